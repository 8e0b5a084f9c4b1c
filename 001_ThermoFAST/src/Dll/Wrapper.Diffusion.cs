/*
 * Managed entry point over the native DLL's diffusion results for the phases of the last phase
 * calculation, with the conventions of Wrapper.cs: a read of an unknown phase or attribute throws.
 */
namespace ThermoFAST.Dll
{
    public static partial class Wrapper
    {
        /// <summary>
        /// Diffusion matrix of a fluid phase of the last calculation, in feed order: 1 Maxwell–Stefan
        /// diffusivities (count = feed components), 2 thermodynamic factor, 3 Fick diffusion
        /// coefficients (count = feed components − 1, the last the reference; 1, the
        /// self-diffusion coefficient, for a pure component). Diffusivities in m²/s.
        /// </summary>
        public static double[,] GetPhaseDiffusionMatrix(int attribute, int count, int phaseIndex)
        {
            var values = new double[count, count];
            int error = 0;
            Subroutine.tf_get_phase_diffusion_c(ref attribute, ref phaseIndex, ref count, values, ref error);
            Check(error, "phase " + phaseIndex + ", diffusion attribute " + attribute);
            return values;
        }
    }
}
