/*
 * The controller's phase envelope and hydrate equilibrium curve calculators, behind the Phase
 * Envelope and Hydrate Equilibrium Curve windows, each made on first use.
 */
namespace ThermoFAST
{
    public partial class TFCalculator
    {
        private PhaseEnvelope.Calculator phaseEnvelopeCalculator;
        private HydrateEquilibriumCurve.Calculator hydrateEquilibriumCurveCalculator;

        /// <summary>The phase envelope calculator.</summary>
        public PhaseEnvelope.Calculator PhaseEnvelopeCalculator => phaseEnvelopeCalculator ??= new PhaseEnvelope.Calculator(this);

        /// <summary>The hydrate equilibrium curve calculator.</summary>
        public HydrateEquilibriumCurve.Calculator HydrateEquilibriumCurveCalculator =>
            hydrateEquilibriumCurveCalculator ??= new HydrateEquilibriumCurve.Calculator(this);
    }
}
