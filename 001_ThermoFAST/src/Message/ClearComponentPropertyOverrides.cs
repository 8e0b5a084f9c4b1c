/*
 * Asks before every component property override is cleared.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Clear Overrides
    /// </summary>
    public class ClearComponentPropertyOverrides : Question
    {
        public ClearComponentPropertyOverrides()
            : base("Clear every component property override and return to the built-in values?", "Clear Overrides")
        {
        }
    }
}
