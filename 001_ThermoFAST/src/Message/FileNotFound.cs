/*
 * Reports a file that does not exist.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// File Not Found
    /// </summary>
    public class FileNotFound : Error
    {
        public FileNotFound(string path)
            : base("The file \"" + path + "\" was not found.", "File Not Found")
        {
        }
    }
}
