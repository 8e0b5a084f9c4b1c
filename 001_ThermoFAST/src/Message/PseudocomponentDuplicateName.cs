/*
 * Warns that a pseudocomponent name is already used.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Duplicate Name
    /// </summary>
    public class PseudocomponentDuplicateName : Warning
    {
        public PseudocomponentDuplicateName()
            : base("Another pseudocomponent has this name. Choose another name.", "Duplicate Name")
        {
        }
    }
}
