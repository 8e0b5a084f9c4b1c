/*
 * Asks before the saved preferences, models and units are deleted.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Delete User Preferences
    /// </summary>
    public class ConfirmDeleteUserPreferences : Question
    {
        public ConfirmDeleteUserPreferences()
            : base("Delete the saved preferences, models and units and return to the defaults?", "Delete User Preferences")
        {
        }
    }
}
