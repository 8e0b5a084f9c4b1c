/*
 * The controller's part that marks the calculators' outputs as no longer valid when the mixture
 * they were calculated for changes. Only calculators already made hold an output.
 */
namespace ThermoFAST
{
    public partial class TFCalculator
    {
        partial void InvalidateOutputs()
        {
            flashCalculator?.Invalidate();
            if (solidCalculator != null) solidCalculator.OutputValid = false;
            if (hydrateCalculator != null) hydrateCalculator.OutputValid = false;
            precipitationCurveCalculator?.ClearOutputs();
            solubilityCurveCalculator?.ClearOutputs();
            freezingPropensityCalculator?.ClearOutputs();
            phasePropertiesCalculator?.ClearOutputs();
            phaseEnvelopeCalculator?.Invalidate();
            if (hydrateEquilibriumCurveCalculator != null) hydrateEquilibriumCurveCalculator.OutputValid = false;
        }
    }
}
