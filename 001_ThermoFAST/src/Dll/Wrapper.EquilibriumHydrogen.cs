/*
 * Managed entry points over the native calculation DLL for equilibrium hydrogen: its ortho and para
 * fractions at a temperature.
 */
using System.Collections.Generic;

namespace ThermoFAST.Dll
{
    public static partial class Wrapper
    {
        /// <summary>
        /// Equilibrium ortho- and para-hydrogen mole fractions at T (K).
        /// </summary>
        public static bool EquilibriumHydrogenFractions(double T, out double orthoFraction, out double paraFraction, Queue<Message.Message> messages)
        {
            int error = 0;
            orthoFraction = paraFraction = double.NaN;
            Subroutine.tf_equilibrium_hydrogen_c(ref T, ref orthoFraction, ref paraFraction, ref error);
            return Report(error, "the equilibrium hydrogen calculation", messages);
        }
    }
}
