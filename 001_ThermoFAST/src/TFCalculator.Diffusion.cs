/*
 * The controller's diffusion side: the diffusion calculator, made on first use.
 */
namespace ThermoFAST
{
    public partial class TFCalculator
    {
        private Diffusion.Calculator diffusionCalculator;

        /// <summary>The calculator of the diffusion windows.</summary>
        public Diffusion.Calculator DiffusionCalculator => diffusionCalculator ??= new Diffusion.Calculator(this);
    }
}
