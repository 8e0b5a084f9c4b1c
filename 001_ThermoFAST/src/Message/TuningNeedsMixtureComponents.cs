/*
 * Warns that tuning needs two or more built-in components in the mixture.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Tuning
    /// </summary>
    public class TuningNeedsMixtureComponents : Warning
    {
        public TuningNeedsMixtureComponents()
            : base("Tuning needs a mixture of at least two built-in components.", "Tuning")
        {
        }
    }
}
