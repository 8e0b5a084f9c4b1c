/*
 * Tells that there was nothing to copy to the clipboard.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Nothing Copied
    /// </summary>
    public class NoDataToCopy : Message
    {
        public NoDataToCopy()
            : base("There is no data to copy.", "Nothing Copied")
        {
        }
    }
}
