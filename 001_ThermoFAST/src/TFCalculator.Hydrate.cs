/*
 * The controller's hydrate calculators, made on first use: the HYDRATES tab's melting point and
 * the Inhibitor Calculator's inhibitors and brine water activity.
 */
namespace ThermoFAST
{
    public partial class TFCalculator
    {
        private Hydrate.Calculator hydrateCalculator;
        private HydrateInhibitor.Calculator hydrateInhibitorCalculator;

        /// <summary>The HYDRATES tab's calculator.</summary>
        public Hydrate.Calculator HydrateCalculator => hydrateCalculator ??= new Hydrate.Calculator(this);

        /// <summary>The Inhibitor Calculator's model.</summary>
        public HydrateInhibitor.Calculator HydrateInhibitorCalculator => hydrateInhibitorCalculator ??= new HydrateInhibitor.Calculator(this);
    }
}
