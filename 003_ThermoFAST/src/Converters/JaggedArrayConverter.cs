/*
 * Copies a jagged array into a rectangular two-dimensional array of the same element type.
 */
using System;
using System.Linq;

namespace ThermoFAST.Converters
{
  // Converter from a jagged array to a 2D array
  public class JaggedArrayConverter
  {
    /// <summary>
    /// See https://stackoverflow.com/a/13259981.
    /// Converting only works if every sub-array has the same length.
    /// </summary>
    public static T[,] To2D<T>(T[][] source)
    {
      try
      {
        int rows = source.Length;
        // Single needs exactly one distinct row length. Rows of lengths 3 and 4, or an empty outer
        // array, make it throw, which is then reported as not rectangular.
        int cols = source.GroupBy(row => row.Length).Single().Key;
        T[,] result = new T[rows, cols];

        for (int i = 0; i < rows; ++i)
        for (int j = 0; j < cols; ++j)
          result[i, j] = source[i][j];

        return result;
      }
      catch (InvalidOperationException)
      {
        throw new InvalidOperationException("The given jagged array is not rectangular");
      }
    }
  }
}
