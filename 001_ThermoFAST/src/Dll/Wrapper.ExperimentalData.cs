/*
 * Managed entry point over the native calculation DLL that the comparison of experimental data
 * with the model calls: the solid transitions of the feed at a pressure.
 */
using System.Collections.Generic;

namespace ThermoFAST.Dll
{
    public static partial class Wrapper
    {
        /// <summary>
        /// Finds the solid transitions of the feed on cooling at p (MPa); count gives their number,
        /// read one by one with tf_get_solid_transition_info_c.
        /// </summary>
        public static bool SolidTransitions(double p, ref int count, Queue<Message.Message> messages) =>
            FindSolidTransitions(p, out count, out _, messages);
    }
}
