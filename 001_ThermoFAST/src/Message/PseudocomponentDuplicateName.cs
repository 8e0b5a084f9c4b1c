/*
 * Warns that a pseudocomponent set name is already used.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Duplicate Name
    /// </summary>
    public class PseudocomponentDuplicateName : Warning
    {
        public PseudocomponentDuplicateName()
            : base("A pseudocomponent set of this name already exists. Choose another name.", "Duplicate Name")
        {
        }
    }
}
