/*
 * Asks, with Yes, No and Cancel, whether unsaved changes are saved before a window closes.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Save Changes
    /// </summary>
    public class SaveChanges : Question
    {
        public SaveChanges()
            : base("Save the changes before closing?", "Save Changes", MessageButtons.YesNoCancel)
        {
        }
    }
}
