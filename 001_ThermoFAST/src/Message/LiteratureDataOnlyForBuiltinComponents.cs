/*
 * Warns that literature data were sought for a component that is not built in.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Literature Data
    /// </summary>
    public class LiteratureDataOnlyForBuiltinComponents : Warning
    {
        public LiteratureDataOnlyForBuiltinComponents()
            : base("Literature data are available only when both components are built-in components.", "Literature Data")
        {
        }
    }
}
