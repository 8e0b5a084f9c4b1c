/*
 * Warns that the quoted data file was unreadable and existing data was kept where available,
 * appending the reason after a blank line.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Unable to Read Data File
    /// </summary>
    public class DataFileReadError : Warning
    {
        public DataFileReadError(string fileName, string reason)
            : base("The data file \"" + fileName + "\" could not be read. Existing data has been retained where available.\n\n" + reason, "Unable to Read Data File")
        {
        }
    }
}
