/*
 * Asks before every user override file is deleted.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Delete User Overrides
    /// </summary>
    public class ConfirmDeleteUserOverrides : Question
    {
        public ConfirmDeleteUserOverrides()
            : base("Delete all component property, flag and ideal heat capacity overrides? This cannot be undone.", "Delete User Overrides")
        {
        }
    }
}
