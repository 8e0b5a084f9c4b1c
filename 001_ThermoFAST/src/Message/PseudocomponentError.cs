/*
 * Reports that the characterisation of pseudocomponents failed.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Pseudocomponent Error
    /// </summary>
    public class PseudocomponentError : Error
    {
        public PseudocomponentError()
            : base("The pseudocomponents could not be calculated. Check the inputs.", "Pseudocomponent Error")
        {
        }
    }
}
