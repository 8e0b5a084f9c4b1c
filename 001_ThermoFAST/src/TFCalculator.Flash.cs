/*
 * The controller's flash side: the FLASH tab's calculator, made on first use, whose output
 * stops being valid when the mixture changes.
 */
namespace ThermoFAST
{
    public partial class TFCalculator
    {
        private Flash.Calculator flashCalculator;

        /// <summary>The calculator of the FLASH tab.</summary>
        public Flash.Calculator FlashCalculator => flashCalculator ??= new Flash.Calculator(this);

        partial void InvalidateOutputs()
        {
            flashCalculator?.Invalidate();
            if (solidCalculator != null) solidCalculator.OutputValid = false;
            if (hydrateCalculator != null) hydrateCalculator.OutputValid = false;
        }
    }
}
