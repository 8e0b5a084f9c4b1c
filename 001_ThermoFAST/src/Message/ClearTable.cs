/*
 * Asks before every row of a data table is cleared.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Clear Table
    /// </summary>
    public class ClearTable : Question
    {
        public ClearTable()
            : base("Clear all rows of this table?", "Clear Table")
        {
        }
    }
}
