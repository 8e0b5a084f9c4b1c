/*
 * Reports that a folder was needed and none was given.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Folder Not Specified
    /// </summary>
    public class FolderNotSpecified : Error
    {
        public FolderNotSpecified()
            : base("No folder has been specified.", "Folder Not Specified")
        {
        }
    }
}
