/*
 * Stand-in for the native calculation DLL: a plain managed replacement for its exported tf_*_c
 * functions, which the program's ThermoFAST.Dll classes call. Like the DLL, it keeps one state for
 * the whole process: the current user feed, the binary interaction vectors set for it, and the
 * phases of the last phase calculation. Callers serialise their use of it (DllOperation.Enter).
 * Conventions at the interface: scalars by reference, arrays by value, 1-based component and phase
 * indices, MPa and K, ASCII byte arrays for text, and a status or error argument that is zero on
 * success. Each concern sits in its own file: the built-in component table, the feed and its
 * component properties, and the phase calculations with their results.
 */
using System.Collections.Generic;
using System.Text;

namespace ThermoFAST.Dll
{
    /// <summary>
    /// The exported functions of the calculation DLL (stand-in).
    /// </summary>
    public static partial class Subroutine
    {
        /// <summary>Status: the component index is not in the current feed.</summary>
        internal const int UnknownComponent = 1;
        /// <summary>Status: the attribute id is not one this DLL knows.</summary>
        internal const int UnknownAttribute = 2;
        /// <summary>Status: an argument (count, value, basis, phase index) is out of range.</summary>
        internal const int InvalidArgument = 3;
        /// <summary>Status: the feed is empty or incomplete for the requested calculation.</summary>
        internal const int InvalidFeed = 4;

        /// <summary>
        /// Answers whether the DLL licence is valid: 1 valid, 0 not. The stand-in has no licence,
        /// so it always answers 0.
        /// </summary>
        public static void tf_licence_valid_c(ref int valid)
        {
            valid = 0;
        }

        /// <summary>
        /// Writes text as ASCII into a fixed byte buffer, padded with zeros and cut at its length.
        /// </summary>
        internal static void WriteText(string text, byte[] buffer)
        {
            var bytes = Encoding.ASCII.GetBytes(text ?? "");
            for (int i = 0; i < buffer.Length; i++)
                buffer[i] = i < bytes.Length ? bytes[i] : (byte)0;
        }

        /// <summary>
        /// Reads ASCII text from a byte buffer up to its first zero byte, without trailing blanks.
        /// </summary>
        internal static string ReadText(byte[] buffer, int start, int length)
        {
            int end = start;
            while (end < start + length && buffer[end] != 0) end++;
            return Encoding.ASCII.GetString(buffer, start, end - start).TrimEnd();
        }
    }

    /// <summary>
    /// The process-wide state of the DLL (stand-in): what the last feed and phase calls left.
    /// </summary>
    internal static class State
    {
        /// <summary>Components of the current user feed, in feed order.</summary>
        public static readonly List<FeedComponent> Feed = new List<FeedComponent>();

        /// <summary>Mole fractions of the feed components (normalised), or null before weights are set.</summary>
        public static double[] Weights;

        /// <summary>Binary interaction vectors of the current feed, by vector id.</summary>
        public static readonly Dictionary<int, double[]> BinaryVectors = new Dictionary<int, double[]>();

        /// <summary>Phases found by the last flash or phase-setting call, in phase order.</summary>
        public static readonly List<Phase> Phases = new List<Phase>();

        /// <summary>Pressure (MPa) and temperature (K) of the last phase calculation.</summary>
        public static double Pressure, Temperature;

        /// <summary>Empties the feed and every result that depends on it.</summary>
        public static void Reset()
        {
            Feed.Clear();
            Weights = null;
            BinaryVectors.Clear();
            Phases.Clear();
        }
    }
}
