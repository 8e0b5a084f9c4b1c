/*
 * One-way converter that shows a unit's short name, or an en dash for a dimensionless unit, a
 * blank string or a hyphen.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using ThermoFAST.Physical;

namespace ThermoFAST.Converters
{
  public sealed class UnitDisplayConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
      // Case order matters: a dimensionless Unit reaches the second case, other strings pass
      // through unchanged, and null or other types give an empty string.
      switch (value) {
        case Unit unit when unit.Type != UnitType.Dimensionless: return unit.ShortName;
        case Unit: return "–";
        case string text when string.IsNullOrWhiteSpace(text) || text == "-": return "–";
        case string text: return text;
        default: return string.Empty;
      }
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
      => throw new NotSupportedException();
  }
}
