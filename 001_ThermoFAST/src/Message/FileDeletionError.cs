/*
 * Reports a file that could not be deleted.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// File Deletion Error
    /// </summary>
    public class FileDeletionError : Error
    {
        public FileDeletionError(string path)
            : base("The file \"" + path + "\" could not be deleted. Close any program using it and try again.", "File Deletion Error")
        {
        }
    }
}
