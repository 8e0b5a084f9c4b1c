/*
 * Warns that a pseudocomponent was given no name.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Name Required
    /// </summary>
    public class PseudocomponentNameRequired : Warning
    {
        public PseudocomponentNameRequired()
            : base("Enter a name for the pseudocomponent.", "Name Required")
        {
        }
    }
}
