/*
 * The controller's equilibrium hydrogen calculator, behind the Ortho-Para Hydrogen window.
 */
namespace ThermoFAST
{
    public partial class TFCalculator
    {
        private EquilibriumHydrogen.Calculator equilibriumHydrogenCalculator;

        /// <summary>The equilibrium hydrogen calculator, made on first use.</summary>
        public EquilibriumHydrogen.Calculator EquilibriumHydrogenCalculator => equilibriumHydrogenCalculator ??= new EquilibriumHydrogen.Calculator(this);
    }
}
