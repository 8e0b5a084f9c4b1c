/*
 * Conversions between managed values and the forms the calculation DLL exchanges: ASCII text in
 * fixed byte blocks, and the DLL's ids of binary interaction vectors.
 */
using System;
using System.Text;

namespace ThermoFAST.Dll
{
    /// <summary>
    /// Helpers for data passed to and from the calculation DLL.
    /// </summary>
    public static class Utility
    {
        /// <summary>
        /// Text of an ASCII byte block filled by the DLL: up to the first zero byte, without the
        /// trailing blanks that pad it.
        /// </summary>
        public static string AsciiByteArrayToString(byte[] bytes)
        {
            int length = Array.IndexOf(bytes, (byte)0);
            return Encoding.ASCII.GetString(bytes, 0, length < 0 ? bytes.Length : length).TrimEnd();
        }

        /// <summary>
        /// Packs count strings into a [width, count] ASCII block, one string per column, each cut
        /// at width and padded with zeros; a null string gives an empty column.
        /// </summary>
        public static byte[,] AsciiStringArrayTo2DByteArray(string[] strings, int width, int count)
        {
            var block = new byte[width, count];
            for (int column = 0; column < count; column++)
            {
                var bytes = Encoding.ASCII.GetBytes(strings[column] ?? "");
                for (int row = 0; row < Math.Min(width, bytes.Length); row++)
                    block[row, column] = bytes[row];
            }
            return block;
        }

        /// <summary>
        /// The DLL's id of the binary interaction vector holding parameters of a type; the DLL
        /// numbers its vectors as the BipType values run (CubicVle 1 … EcsTcndF 9).
        /// </summary>
        public static int GetPropertyVectorIndex(Enum.BipType type)
        {
            return (int)type;
        }
    }
}
