/*
 * Tells that data was copied to the clipboard.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Copied
    /// </summary>
    public class CopiedToClipboard : Message
    {
        public CopiedToClipboard()
            : base("The data has been copied to the clipboard.", "Copied")
        {
        }
    }
}
