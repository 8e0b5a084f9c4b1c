/*
 * Warns that the diffusion calculation cannot run for the fluid and models chosen.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Diffusion Not Available
    /// </summary>
    public class DiffusionCalculationNotAllowed : Warning
    {
        public DiffusionCalculationNotAllowed()
            : base("Diffusion coefficients cannot be calculated for this fluid with the selected models.", "Diffusion Not Available")
        {
        }
    }
}
