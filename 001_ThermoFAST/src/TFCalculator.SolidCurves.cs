/*
 * The controller's curves along the solid calculator's p–T path: solid precipitation, solubility,
 * freezing propensity and phase properties, each calculator made on first use.
 */
namespace ThermoFAST
{
    public partial class TFCalculator
    {
        private PrecipitationCurve.Calculator precipitationCurveCalculator;
        private SolubilityCurve.Calculator solubilityCurveCalculator;
        private FreezingPropensity.Calculator freezingPropensityCalculator;
        private PhaseProperties.Calculator phasePropertiesCalculator;

        /// <summary>The solid precipitation curve's calculator.</summary>
        public PrecipitationCurve.Calculator PrecipitationCurveCalculator => precipitationCurveCalculator ??= new PrecipitationCurve.Calculator(this);

        /// <summary>The solubility curve's calculator.</summary>
        public SolubilityCurve.Calculator SolubilityCurveCalculator => solubilityCurveCalculator ??= new SolubilityCurve.Calculator(this);

        /// <summary>The freezing propensity curves' calculator.</summary>
        public FreezingPropensity.Calculator FreezingPropensityCalculator => freezingPropensityCalculator ??= new FreezingPropensity.Calculator(this);

        /// <summary>The phase properties' calculator.</summary>
        public PhaseProperties.Calculator PhasePropertiesCalculator => phasePropertiesCalculator ??= new PhaseProperties.Calculator(this);
    }
}
