/*
 * Reports clipboard text that could not be read as component properties, naming the data sought.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Invalid Clipboard Data
    /// </summary>
    public class InvalidComponentPropertyClipboardData : Error
    {
        public InvalidComponentPropertyClipboardData(string function)
            : base("The clipboard does not hold valid " + function + " data.", "Invalid Clipboard Data")
        {
        }
    }
}
