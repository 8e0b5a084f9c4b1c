/*
 * Managed entry points over the native calculation DLL. Each method copies its arguments into the
 * by-reference form the native function takes, calls it, and turns its status into the result the
 * callers expect: methods that load or calculate return false and queue an error message, and
 * methods that read a value throw ArgumentException, because a read of an unknown component,
 * phase or attribute is a fault of the caller. Callers hold a DllOperation scope around sequences
 * that must see one feed.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.Dll
{
    /// <summary>
    /// The program's calls into the calculation DLL.
    /// </summary>
    public static class Wrapper
    {
        /// <summary>
        /// Asks the DLL whether its licence is valid.
        /// </summary>
        public static bool LicenceValid()
        {
            int valid = 0;
            Subroutine.tf_licence_valid_c(ref valid);
            return valid == 1;
        }

        /// <summary>
        /// Number of built-in components the DLL holds; their ids run from 1 to this number.
        /// </summary>
        public static int GetBuiltinComponentCount()
        {
            int count = 0;
            Subroutine.tf_get_builtin_component_count_c(ref count);
            return count;
        }

        /// <summary>
        /// Text attribute of a built-in component: 1 name, 2 chemical formula, 3 CAS registry
        /// number, 4 synonyms separated by '|'.
        /// </summary>
        public static string GetBuiltinComponentString(int id, int attribute)
        {
            var text = new byte[256];
            int status = 0;
            Subroutine.tf_get_builtin_component_string_c(ref id, ref attribute, text, ref status);
            Check(status, "built-in component " + id + ", text attribute " + attribute);
            return Utility.AsciiByteArrayToString(text);
        }

        /// <summary>
        /// Flag of a built-in component: 1 hydrate former, 2 can freeze.
        /// </summary>
        public static bool GetBuiltinComponentFlag(int id, int attribute)
        {
            int value = 0, status = 0;
            Subroutine.tf_get_builtin_component_flag_c(ref id, ref attribute, ref value, ref status);
            Check(status, "built-in component " + id + ", flag " + attribute);
            return value != 0;
        }

        /// <summary>
        /// Scalar property propertyIndex of the component at 1-based feed position componentIndex;
        /// NaN where the DLL holds no value.
        /// </summary>
        public static double GetComponentProperty(int propertyIndex, int componentIndex)
        {
            double value = double.NaN;
            int status = 0;
            Subroutine.tf_get_component_property_c(ref propertyIndex, ref componentIndex, ref value, ref status);
            Check(status, "component " + componentIndex + ", property " + propertyIndex);
            return value;
        }

        /// <summary>
        /// First count values of property vector vectorId (1 ideal-gas Cp polynomial) of the
        /// component at 1-based feed position componentIndex.
        /// </summary>
        public static double[] GetComponentPropertyVector(int vectorId, int count, int componentIndex)
        {
            var values = new double[count];
            int status = 0;
            Subroutine.tf_get_component_property_vector_c(ref vectorId, ref count, ref componentIndex, values, ref status);
            Check(status, "component " + componentIndex + ", property vector " + vectorId);
            return values;
        }

        /// <summary>
        /// Empties the DLL's user feed.
        /// </summary>
        public static bool ResetUserFeed(Queue<Message.Message> messages)
        {
            int error = 0;
            Subroutine.tf_reset_user_feed_c(ref error);
            return Report(error, "resetting the feed", messages);
        }

        /// <summary>
        /// Appends count built-in components, by id, to the user feed, each with its own flag
        /// allowing solids.
        /// </summary>
        public static bool SetFeedBuiltinComponents(int count, int[] builtinIds, bool[] solidsAllowed, Queue<Message.Message> messages)
        {
            int error = 0;
            var flags = solidsAllowed.Select(allowed => allowed ? 1 : 0).ToArray();
            Subroutine.tf_set_feed_builtin_comps_c(ref count, builtinIds, flags, ref error);
            return Report(error, "loading the feed components", messages);
        }

        /// <summary>
        /// Sets the amounts of the count feed components, in feed order.
        /// </summary>
        public static bool SetFeedWeights(int count, double[] weights, Queue<Message.Message> messages)
        {
            int error = 0;
            Subroutine.tf_set_feed_weights_c(ref count, weights, ref error);
            return Report(error, "setting the feed composition", messages);
        }

        /// <summary>
        /// Flashes the feed at p (MPa) and T (K); calculationTypeId 1 is the PT flash. Gives the
        /// number of phases (roots) found, which GetPhaseString and GetPhaseVector then read.
        /// </summary>
        public static bool Flash(int calculationTypeId, double p, double T, out int numberOfRoots, Queue<Message.Message> messages)
        {
            int error = 0;
            numberOfRoots = 0;
            Subroutine.tf_flash_c(ref calculationTypeId, ref p, ref T, ref numberOfRoots, ref error);
            return Report(error, "the flash calculation", messages);
        }

        /// <summary>
        /// Text attribute of a phase of the last calculation: 1 its name ("Vapour", "Liquid",
        /// "Solid").
        /// </summary>
        public static string GetPhaseString(int attribute, int phaseIndex)
        {
            var text = new byte[64];
            int status = 0;
            Subroutine.tf_get_phase_string_c(ref attribute, ref phaseIndex, text, ref status);
            Check(status, "phase " + phaseIndex + ", text attribute " + attribute);
            return Utility.AsciiByteArrayToString(text);
        }

        /// <summary>
        /// Whether a phase of the last calculation is of a kind: flag 1 liquid, 2 vapour, 3 solid.
        /// </summary>
        public static bool GetPhaseFlag(int flag, int phaseIndex)
        {
            int value = 0, status = 0;
            Subroutine.tf_get_phase_flag_c(ref flag, ref phaseIndex, ref value, ref status);
            Check(status, "phase " + phaseIndex + ", flag " + flag);
            return value != 0;
        }

        /// <summary>
        /// Composition of a phase of the last calculation for the first count feed components, in
        /// feed order: basis 1 mole fractions, 2 mass fractions.
        /// </summary>
        public static double[] GetPhaseVector(int basis, int count, int phaseIndex)
        {
            var values = new double[count];
            int attribute = 1, code = 0;
            Subroutine.tf_get_phase_property_vector_c(ref attribute, ref count, ref phaseIndex, ref basis, values, ref code);
            Check(code, "phase " + phaseIndex + ", composition");
            return values;
        }

        private static void Check(int status, string what)
        {
            if (status != 0)
                throw new ArgumentException("The calculation library refused " + what + " (status " + status + ").");
        }

        private static bool Report(int error, string what, Queue<Message.Message> messages)
        {
            if (error == 0)
                return true;
            messages?.Enqueue(new Message.Error("The calculation library failed in " + what + " (error " + error + ").",
                "ThermoFAST DLL Error"));
            return false;
        }
    }
}
