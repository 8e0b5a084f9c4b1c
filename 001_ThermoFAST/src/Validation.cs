/*
 * How numbers are shown: the number of significant digits the user chose in Preferences, an event
 * raised when it changes, and the formatting every grid and copied table uses.
 */
using System;
using System.Globalization;

namespace ThermoFAST
{
    /// <summary>
    /// The display precision and the formatting of displayed numbers.
    /// </summary>
    public static class Validation
    {
        private static int displayPrecision = 5;

        /// <summary>Raised after DisplayPrecision takes a new value.</summary>
        public static event EventHandler DisplayPrecisionChanged;

        /// <summary>The number of significant digits numbers are shown with; 5 by default.</summary>
        public static int DisplayPrecision
        {
            get => displayPrecision;
            set
            {
                if (value == displayPrecision)
                    return;
                displayPrecision = value;
                DisplayPrecisionChanged?.Invoke(null, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Formats a value with DisplayPrecision significant digits in the current culture; NaN
        /// gives <paramref name="nanText"/>, e.g. "-" or an empty cell.
        /// </summary>
        public static string FormatDouble(double value, string nanText = "")
        {
            return double.IsNaN(value) ? nanText : value.ToString("G" + displayPrecision, CultureInfo.CurrentCulture);
        }
    }
}
