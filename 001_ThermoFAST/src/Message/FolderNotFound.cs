/*
 * Reports a folder that does not exist.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Folder Not Found
    /// </summary>
    public class FolderNotFound : Error
    {
        public FolderNotFound(string folder)
            : base("The folder \"" + folder + "\" was not found.", "Folder Not Found")
        {
        }
    }
}
