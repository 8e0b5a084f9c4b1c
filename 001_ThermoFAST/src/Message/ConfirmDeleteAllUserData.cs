/*
 * Asks before every user data file and folder is deleted.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Delete All User Data
    /// </summary>
    public class ConfirmDeleteAllUserData : Question
    {
        public ConfirmDeleteAllUserData()
            : base("Delete all user data: preferences, units, models, component sets, pseudocomponent sets, mixtures, overrides and tuning datasets? This cannot be undone.", "Delete All User Data")
        {
        }
    }
}
