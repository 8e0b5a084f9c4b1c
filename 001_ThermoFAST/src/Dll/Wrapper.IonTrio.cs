/*
 * Managed entry points over the native calculation DLL for electrolyte solutions: the properties of
 * a trio of ions (or a pair) at given molalities.
 */
using System.Collections.Generic;

namespace ThermoFAST.Dll
{
    public static partial class Wrapper
    {
        /// <summary>
        /// Properties of two or three ions, by catalogue id, at molalities in mol/kg water, in trio
        /// order (the first electrolyte's own ion, the shared ion, the second electrolyte's own
        /// ion). Gives the twelve values in IonTrio.PropertyId order, NaN where the ions have none.
        /// </summary>
        public static bool IonTrioProperties(int[] ionIds, double[] molalities, out double[] properties, Queue<Message.Message> messages)
        {
            int count = ionIds.Length, error = 0;
            properties = new double[12];
            Subroutine.tf_ion_trio_c(ref count, ionIds, molalities, properties, ref error);
            return Report(error, "the electrolyte calculation", messages);
        }
    }
}
