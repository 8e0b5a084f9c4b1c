/*
 * Managed entry points over the native calculation DLL for the curves along a p–T path: the
 * solid–fluid flash, whose phases (fluid phases, then pure solids) are read as after any flash,
 * and the freezing propensity of each feed component.
 */
using System.Collections.Generic;

namespace ThermoFAST.Dll
{
    public static partial class Wrapper
    {
        /// <summary>
        /// Solid–fluid flash of the feed at p (MPa) and T (K), where solidFormers holds 1 at the
        /// 0-based position of each feed component that may precipitate; gives the number of phases.
        /// </summary>
        public static bool SolidFluidFlash(double p, double T, int[] solidFormers, out int phaseCount, Queue<Message.Message> messages)
        {
            int error = 0;
            phaseCount = 0;
            Subroutine.tf_solid_fluid_flash_c(ref p, ref T, solidFormers, ref phaseCount, ref error);
            return Report(error, "the solid–fluid flash", messages);
        }

        /// <summary>
        /// Freezing propensity, ln(x / xsat), of the first count feed components at p (MPa) and
        /// T (K), in feed order; NaN for a component that may not freeze.
        /// </summary>
        public static bool FreezingPropensity(double p, double T, int count, out double[] values, Queue<Message.Message> messages)
        {
            int error = 0;
            values = new double[count];
            Subroutine.tf_freezing_propensity_c(ref p, ref T, ref count, values, ref error);
            return Report(error, "the freezing propensity calculation", messages);
        }
    }
}
