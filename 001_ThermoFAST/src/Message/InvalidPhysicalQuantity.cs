/*
 * Warns of a missing or invalid input, with the caller's text.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Invalid Input
    /// </summary>
    public class InvalidPhysicalQuantity : Warning
    {
        public InvalidPhysicalQuantity(string text)
            : base(text, "Invalid Input")
        {
        }
    }
}
