/*
 * Asks before a saved file is deleted.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Delete File
    /// </summary>
    public class DeleteSavedFile : Question
    {
        public DeleteSavedFile()
            : base("Delete the saved file?", "Delete File")
        {
        }
    }
}
