/*
 * Reports a folder that could not be deleted.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Folder Deletion Error
    /// </summary>
    public class FolderDeletionError : Error
    {
        public FolderDeletionError(string path)
            : base("The folder \"" + path + "\" could not be deleted. Close any program using it and try again.", "Folder Deletion Error")
        {
        }
    }
}
