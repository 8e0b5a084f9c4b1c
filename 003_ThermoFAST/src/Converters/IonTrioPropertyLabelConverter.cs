/*
 * Multi-binding converter turning an Ion Trio row or graph variable into its property description
 * or its label.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using ThermoFAST.IonTrio;
using ThermoFAST.Utility;

namespace ThermoFAST.Converters
{
  public sealed class IonTrioPropertyLabelConverter : IMultiValueConverter
  {
    public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
    {
      if (values.Length == 0) return null;

      // Only the first value selects the property; any other type there yields null, which
      // displays nothing.
      PropertyId? propertyId = values[0] switch {
        IonTrioPropertyRow row => row.PropertyId,
        GraphVariable graphVariable => graphVariable.PropertyId,
        _ => (PropertyId?)null
      };
      if (propertyId is null) return null;

      // Tooltip-only lookup: no calculator needed.
      if (parameter as string == "Description")
        return IonTrioPropertyLabels.GetDescription(propertyId.Value);

      // A label needs the calculator as exactly the second value, since the ion and electrolyte
      // symbols come from it; no unit is appended.
      if (values.Length != 2 || values[1] is not Calculator calculator) return null;
      return IonTrioPropertyLabels.Create(propertyId.Value, calculator);
    }

    public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
      => throw new NotSupportedException();
  }
}
