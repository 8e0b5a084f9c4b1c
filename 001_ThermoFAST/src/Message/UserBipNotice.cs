/*
 * Asks once, before the parameter editors open, whether the user goes on to edit binary interaction parameters.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Binary Interaction Parameters
    /// </summary>
    public class UserBipNotice : Question
    {
        public UserBipNotice()
            : base("Binary interaction parameters edited here replace the built-in values for this mixture, and the results change with them. Continue?", "Binary Interaction Parameters")
        {
        }
    }
}
