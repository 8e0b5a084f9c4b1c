/*
 * Asks whether the current mixture takes the data of pseudocomponents that were edited.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Pseudocomponents Modified
    /// </summary>
    public class PseudocomponentsModified : Question
    {
        public PseudocomponentsModified()
            : base("The pseudocomponents of the current mixture have changed. Update the mixture with the new data?", "Pseudocomponents Modified")
        {
        }
    }
}
