/*
 * The controller's solids calculator, made on first use.
 */
namespace ThermoFAST
{
    public partial class TFCalculator
    {
        private Solid.Calculator solidCalculator;

        /// <summary>The SOLIDS tab's calculator: solid transitions and solubility.</summary>
        public Solid.Calculator SolidCalculator => solidCalculator ??= new Solid.Calculator(this);
    }
}
