/*
 * Converters between doubles and text where NaN marks a missing value. The two DoubleConverterBase
 * variants differ only in the placeholder shown for NaN, while DoubleDisplayConverter is
 * display-only and uses an en dash.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using ThermoFAST.Utility;

namespace ThermoFAST.Converters
{
  public abstract class DoubleConverterBase : IValueConverter
  {
    /// <summary>Text shown when the underlying value is missing (NaN / not a double).</summary>
    protected abstract string Placeholder { get; }

    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
      // Anything that is not a boxed double, null included, shows as the placeholder.
      if (value is double d)
        return double.IsNaN(d) ? Placeholder : Validation.FormatDouble(d, "-");
      return Placeholder;
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
      string str = value?.ToString()?.Trim();
      // Blank text or the placeholder itself reads back as NaN, so clearing a cell stores a
      // missing value.
      if (string.IsNullOrEmpty(str) || str == Placeholder) return double.NaN;
      // Uses the binding's culture and accepts exponents and group separators: in en-US "1,234.5"
      // gives 1234.5. Unparseable text also becomes NaN rather than a validation error.
      return double.TryParse(str, NumberStyles.Float | NumberStyles.AllowThousands, culture, out double d) ? d : double.NaN;
    }
  }

  public sealed class DoubleConverter : DoubleConverterBase
  {
    protected override string Placeholder => "";
  }

  public sealed class DoubleDashConverter : DoubleConverterBase
  {
    protected override string Placeholder => "–";
  }

  /// <summary>
  /// Converter for displaying a number that may be absent as an endash (–) string
  /// </summary>
  public class DoubleDisplayConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
      if (value is double d)
        return Validation.FormatDouble(d, "–");
      return "–";
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
      => throw new NotImplementedException();
  }
}
