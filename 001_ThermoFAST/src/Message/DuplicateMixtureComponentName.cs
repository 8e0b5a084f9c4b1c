/*
 * Warns that a component alias is already used in the mixture.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Duplicate Name
    /// </summary>
    public class DuplicateMixtureComponentName : Warning
    {
        public DuplicateMixtureComponentName(string name)
            : base("The name \"" + name + "\" is already used by another component of the mixture.", "Duplicate Name")
        {
        }
    }
}
