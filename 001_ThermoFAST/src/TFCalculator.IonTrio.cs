/*
 * The controller's ion trio calculator, shared by the Ion Trio and Ion Trio Curves windows.
 */
namespace ThermoFAST
{
    public partial class TFCalculator
    {
        private IonTrio.Calculator ionTrioCalculator;

        /// <summary>The ion trio calculator, made on first use.</summary>
        public IonTrio.Calculator IonTrioCalculator => ionTrioCalculator ??= new IonTrio.Calculator(this);
    }
}
