/*
 * Managed entry points over the native DLL's flashes of every specification and the properties
 * of the phases they leave, with the conventions of Wrapper.cs: a flash returns false and queues
 * an error message when the DLL fails, and a read of an unknown phase or attribute throws.
 */
using System.Collections.Generic;

namespace ThermoFAST.Dll
{
    public static partial class Wrapper
    {
        /// <summary>
        /// Flashes the feed to a specification; calculationTypeId numbers the types as
        /// Enum.FlashType. p (MPa) and T (K) are inputs or, where the type finds them, outputs.
        /// specification is the vapour fraction (PQ, TQ; qualityBasis 1 molar, 2 mass), the
        /// enthalpy in J/mol (PH), the entropy in J/(mol K) (PS), the density in mol/dm³ (TD) or
        /// the internal energy in J/mol (UD, whose density in mol/dm³ is density). Gives the
        /// number of phases found.
        /// </summary>
        public static bool Flash(int calculationTypeId, ref double p, ref double T, double specification, double density,
            int qualityBasis, out int numberOfRoots, Queue<Message.Message> messages)
        {
            int error = 0;
            numberOfRoots = 0;
            Subroutine.tf_flash_spec_c(ref calculationTypeId, ref p, ref T, ref specification, ref density, ref qualityBasis,
                ref numberOfRoots, ref error);
            return Report(error, "the flash calculation", messages);
        }

        /// <summary>
        /// Scalar property of a phase of the last calculation: 5 density (basis 1 mol/dm³, 2
        /// kg/m³), 9 entropy, 10 enthalpy, 11 internal energy (basis 1 per mole, 2 per kilogram),
        /// 12 the share of the feed in the phase (basis 1 moles, 2 mass).
        /// </summary>
        public static double GetPhaseProperty(int attribute, int phaseIndex, int basis)
        {
            double value = double.NaN;
            int code = 0;
            Subroutine.tf_get_phase_property_c(ref attribute, ref phaseIndex, ref basis, ref value, ref code);
            Check(code, "phase " + phaseIndex + ", property " + attribute);
            return value;
        }

        /// <summary>
        /// Property vector of a phase of the last calculation for the first count feed components,
        /// in feed order: 1 composition, 3 fugacity (MPa); basis 1 molar, 2 mass.
        /// </summary>
        public static double[] GetPhasePropertyVector(int attribute, int count, int phaseIndex, int basis)
        {
            var values = new double[count];
            int code = 0;
            Subroutine.tf_get_phase_property_vector_c(ref attribute, ref count, ref phaseIndex, ref basis, values, ref code);
            Check(code, "phase " + phaseIndex + ", property vector " + attribute);
            return values;
        }
    }
}
