/*
 * Warns that a pseudocomponent set was saved without a name.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Name Required
    /// </summary>
    public class PseudocomponentNameRequired : Warning
    {
        public PseudocomponentNameRequired()
            : base("Enter a name for the pseudocomponent set.", "Name Required")
        {
        }
    }
}
