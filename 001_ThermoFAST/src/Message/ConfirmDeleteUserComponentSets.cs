/*
 * Asks before every user component set is deleted.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Delete User Component Sets
    /// </summary>
    public class ConfirmDeleteUserComponentSets : Question
    {
        public ConfirmDeleteUserComponentSets()
            : base("Delete all user component sets and pseudocomponent sets, with the mixtures that use them? This cannot be undone.", "Delete User Component Sets")
        {
        }
    }
}
