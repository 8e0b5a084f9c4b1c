/*
 * Reports clipboard text that could not be read as binary interaction parameters, with the reason.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Invalid Clipboard Data
    /// </summary>
    public class InvalidBipClipboardData : Error
    {
        public InvalidBipClipboardData(string error)
            : base("The clipboard does not hold a valid table of binary interaction parameters.\n\n" + error, "Invalid Clipboard Data")
        {
        }
    }
}
