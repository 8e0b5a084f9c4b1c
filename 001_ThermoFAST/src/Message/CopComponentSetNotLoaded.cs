/*
 * Reports that a case's streams were imported with no custom component set loaded.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Component Set Not Loaded
    /// </summary>
    public class CopComponentSetNotLoaded : Error
    {
        public CopComponentSetNotLoaded()
            : base("Load the custom component set of the case before importing its streams.", "Component Set Not Loaded")
        {
        }
    }
}
