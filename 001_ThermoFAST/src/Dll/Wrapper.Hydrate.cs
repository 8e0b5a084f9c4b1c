/*
 * Managed entry points over the native calculation DLL for gas hydrates: the water activity the
 * hydrate calculations take, the formation temperature or pressure of the feed, the properties of
 * the phases at the formation point, and the water activity of a brine.
 */
using System.Collections.Generic;

namespace ThermoFAST.Dll
{
    public static partial class Wrapper
    {
        /// <summary>
        /// Sets the water activity (1 for pure water) that the hydrate calculations take.
        /// </summary>
        public static bool SetWaterActivity(double activity, Queue<Message.Message> messages)
        {
            int error = 0;
            Subroutine.tf_set_water_activity_c(ref activity, ref error);
            return Report(error, "setting the water activity", messages);
        }

        /// <summary>
        /// Finds the hydrate formation temperature of the feed at pressureMPa: lower and upper
        /// (K) bracket it, transitions gives the number of boundaries found. The phases at the
        /// formation point, the hydrate last, are then those of the last calculation.
        /// </summary>
        public static bool FindHydrateFormationTemperature(double pressureMPa, out double lower, out double upper, out int transitions,
            Queue<Message.Message> messages)
        {
            int error = 0;
            lower = upper = double.NaN;
            transitions = 0;
            Subroutine.tf_find_hydrate_temperature_c(ref pressureMPa, ref lower, ref upper, ref transitions, ref error);
            return Report(error, "the hydrate formation temperature", messages);
        }

        /// <summary>
        /// Finds the hydrate formation pressure (MPa) of the feed at T (K); the phases at the
        /// formation point, the hydrate last, are then those of the last calculation.
        /// </summary>
        public static bool FindHydrateFormationPressure(double T, out double pressureMPa, Queue<Message.Message> messages)
        {
            int error = 0;
            pressureMPa = double.NaN;
            Subroutine.tf_find_hydrate_pressure_c(ref T, ref pressureMPa, ref error);
            return Report(error, "the hydrate formation pressure", messages);
        }

        /// <summary>
        /// Number of phases of the last phase calculation.
        /// </summary>
        public static int GetPhaseCount()
        {
            int count = 0;
            Subroutine.tf_get_phase_count_c(ref count);
            return count;
        }

        /// <summary>
        /// Property of a phase of the last hydrate calculation: 1 structure (1 sI, 2 sII), 2
        /// small-cage and 3 large-cage occupancy, 4 hydration number, 5 density (kg/m³); NaN where
        /// the phase has none.
        /// </summary>
        public static double GetHydrateProperty(int attribute, int phaseIndex)
        {
            double value = double.NaN;
            int status = 0;
            Subroutine.tf_get_hydrate_property_c(ref attribute, ref phaseIndex, ref value, ref status);
            Check(status, "phase " + phaseIndex + ", hydrate property " + attribute);
            return value;
        }

        /// <summary>
        /// Water activity of a brine whose ions have the given charges and molalities (mol/kg of
        /// water).
        /// </summary>
        public static bool BrineWaterActivity(int[] charges, double[] molalities, out double activity, Queue<Message.Message> messages)
        {
            int error = 0, count = charges.Length;
            activity = double.NaN;
            Subroutine.tf_brine_water_activity_c(ref count, charges, molalities, ref activity, ref error);
            return Report(error, "the water activity calculation", messages);
        }
    }
}
