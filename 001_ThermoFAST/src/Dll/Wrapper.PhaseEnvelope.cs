/*
 * Managed entry points over the native calculation DLL for phase envelopes: the vapour–liquid
 * envelope of the feed with its critical point, and maps of the feed's phase boundaries with the
 * progress of the map reported, and the map stopped, through a callback.
 */
using System;
using System.Collections.Generic;

namespace ThermoFAST.Dll
{
    public static partial class Wrapper
    {
        /// <summary>
        /// Traces the vapour–liquid envelope of the feed from pressureMPa to its critical point:
        /// points bubble and dew points each (T in K, p in MPa), the last being the critical point.
        /// </summary>
        public static bool VapourLiquidEnvelope(double pressureMPa, int points, out double[] bubbleT, out double[] bubbleP,
            out double[] dewT, out double[] dewP, out double criticalT, out double criticalP, Queue<Message.Message> messages)
        {
            int error = 0;
            bubbleT = new double[points]; bubbleP = new double[points]; dewT = new double[points]; dewP = new double[points];
            criticalT = criticalP = double.NaN;
            Subroutine.tf_vle_envelope_c(ref pressureMPa, ref points, bubbleT, bubbleP, dewT, dewP, ref criticalT, ref criticalP, ref error);
            return Report(error, "the phase envelope", messages);
        }

        /// <summary>
        /// Maps the feed's phase boundaries on a sampling × sampling grid: type 1 p–T (x T in K, y p
        /// in MPa), 2 z–T at fixedValue MPa, 3 z–p at fixedValue K, z being the mole fraction of
        /// component (feed position) of a binary feed. progress hears the stage (1 sampling, 2
        /// locating boundaries) and the rows done of the total, and answers false to stop; a
        /// stopped map sets stopped and queues nothing. count gives the boundaries, which
        /// GetPhaseBoundary reads.
        /// </summary>
        public static bool PhaseBoundaryMap(int type, double fixedValue, double xMinimum, double xMaximum, double yMinimum,
            double yMaximum, int sampling, int maxPoints, int component, Func<int, int, int, bool> progress, out int count,
            out bool stopped, Queue<Message.Message> messages)
        {
            int error = 0;
            count = 0;
            Subroutine.tf_phase_boundary_map_c(ref type, ref fixedValue, ref xMinimum, ref xMaximum, ref yMinimum, ref yMaximum,
                ref sampling, ref maxPoints, ref component, (ref int stage, ref int current, ref int total) => progress(stage, current, total) ? 0 : 1,
                ref count, ref error);
            stopped = error == Subroutine.Stopped;
            return !stopped && Report(error, "the phase boundary map", messages);
        }

        /// <summary>
        /// Boundary index (1-based) of the last map, of at most maxPoints points: its type (the
        /// states on its two sides joined by '-'), z (NaN on a p–T map), T (K) and p (MPa).
        /// </summary>
        public static string GetPhaseBoundary(int index, int maxPoints, out double[] z, out double[] T, out double[] p)
        {
            var text = new byte[64];
            int count = 0, error = 0;
            z = new double[maxPoints]; T = new double[maxPoints]; p = new double[maxPoints];
            Subroutine.tf_get_boundary_c(ref index, text, ref count, z, T, p, ref error);
            Check(error, "phase boundary " + index);
            Array.Resize(ref z, count); Array.Resize(ref T, count); Array.Resize(ref p, count);
            return Utility.AsciiByteArrayToString(text);
        }
    }
}
