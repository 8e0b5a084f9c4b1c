/*
 * Shows an integer as text and reads it back as at least 1: "0", "-3" or "abc" all become 1, while
 * "12" stays 12.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using ThermoFAST.Utility;

namespace ThermoFAST.Converters
{
  public class PositiveIntConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
      return value.ToString();
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
        return int.TryParse(value.ToString(), out int intValue) && intValue >= 1 ? intValue : 1;
    }
  }
}
