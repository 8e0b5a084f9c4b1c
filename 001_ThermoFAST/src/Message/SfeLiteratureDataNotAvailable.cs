/*
 * Tells that no solid-fluid equilibrium literature data exist for the components.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Literature Data
    /// </summary>
    public class SfeLiteratureDataNotAvailable : Message
    {
        public SfeLiteratureDataNotAvailable()
            : base("No solid-fluid equilibrium literature data are available for these components.", "Literature Data")
        {
        }
    }
}
