/*
 * One-way converter showing a value's ToString, with null, NaN and a lone hyphen all shown as an
 * en dash.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace ThermoFAST.Converters
{
  public class ToStringConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
      if (value == null) return "–";
      if (value is double doubleValue && double.IsNaN(doubleValue)) return "–";
      // Only an exact "-" is replaced; "-5" is shown as is.
      string display = value.ToString();
      return display == "-" ? "–" : display;
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
      throw new NotImplementedException();
    }
  }
}
