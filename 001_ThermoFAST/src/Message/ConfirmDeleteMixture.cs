/*
 * Asks before a saved mixture is deleted.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Delete Mixture
    /// </summary>
    public class ConfirmDeleteMixture : Question
    {
        public ConfirmDeleteMixture(string mixtureName)
            : base("Delete the mixture \"" + mixtureName + "\"?", "Delete Mixture")
        {
        }
    }
}
