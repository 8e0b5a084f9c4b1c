/*
 * Warns that an imported case names a component the loaded component set does not hold.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Component Not Found
    /// </summary>
    public class ComponentSetDoesNotContainComponent : Warning
    {
        public ComponentSetDoesNotContainComponent(string componentSetName, string componentName)
            : base("The component set \"" + componentSetName + "\" does not contain the component \"" + componentName + "\".", "Component Not Found")
        {
        }
    }
}
