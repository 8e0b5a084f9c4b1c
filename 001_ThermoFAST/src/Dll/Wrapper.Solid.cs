/*
 * Managed entry points over the native calculation DLL for solids: the solid transitions of the
 * feed on cooling at a pressure, and the solubility of a component's solid.
 */
using System.Collections.Generic;

namespace ThermoFAST.Dll
{
    public static partial class Wrapper
    {
        /// <summary>
        /// Finds the solid transitions of the feed on cooling at p (MPa); count gives their number,
        /// which GetSolidTransitionInfo then reads, and solids the 1-based feed position of the
        /// component whose solid appears in each.
        /// </summary>
        public static bool FindSolidTransitions(double p, out int count, out int[] solids, Queue<Message.Message> messages)
        {
            int error = 0;
            count = 0;
            solids = new int[16];
            Subroutine.tf_find_solid_transitions_c(ref p, ref count, solids, ref error);
            return Report(error, "the search for solid transitions", messages);
        }

        /// <summary>
        /// Temperature (K) and label ("&lt;old phases&gt; to &lt;new phases&gt;", a Baker–May
        /// pathway name) of solid transition index (1-based) of the last search.
        /// </summary>
        public static string GetSolidTransitionInfo(int index, out double temperature)
        {
            temperature = double.NaN;
            var label = new byte[64];
            int error = 0;
            Subroutine.tf_get_solid_transition_info_c(ref index, ref temperature, new double[3], new double[3], label, new byte[256], ref error);
            Check(error, "solid transition " + index);
            return Utility.AsciiByteArrayToString(label);
        }

        /// <summary>
        /// Solubility of the component at 1-based feed position componentIndex in the rest of the
        /// feed at p (MPa) and T (K), as a mole fraction z and a mass fraction w.
        /// </summary>
        public static bool Solubility(int componentIndex, double p, double T, out double z, out double w, Queue<Message.Message> messages)
        {
            int error = 0;
            z = w = double.NaN;
            Subroutine.tf_solubility_c(ref componentIndex, ref p, ref T, ref z, ref w, new int[16], ref error);
            return Report(error, "the solubility calculation", messages);
        }
    }
}
