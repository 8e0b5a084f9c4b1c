/*
 * Produces tooltip descriptions and rich-text labels for Ion Trio properties. Create maps the
 * property to a component index and picks the matching ion or electrolyte symbol from the
 * calculator. It then writes an italic symbol, any subscript and the bracketed symbol through
 * MathTextBuilder, and optionally appends a unit. Finally it attaches, as the tooltip, the
 * description from the table GetDescription reads.
 */
using System.Collections.Generic;
using System.Windows.Controls;
using ThermoFAST.IonTrio;
using ThermoFAST.Physical;

namespace ThermoFAST.Utility
{
  /// <summary>
  /// Builds display labels for Ion Trio properties. The component symbols come from the
  /// calculator, so labels are constructed at display time rather than stored on the
  /// <see cref="PropertyId"/>.
  /// </summary>
  internal static class IonTrioPropertyLabels
  {
    /// <summary>
    /// Indexing throws KeyNotFoundException for a property without an entry, so a new PropertyId
    /// needs a description here as well as a case in Create.
    /// </summary>
    public static string GetDescription(PropertyId propertyId) => descriptions[propertyId];

    private static readonly Dictionary<PropertyId, string> descriptions = new() {
      { PropertyId.IonicStrength,            "Ionic strength of the solution" },
      { PropertyId.Ion1Molality,             "Molality of the first ion" },
      { PropertyId.Ion2Molality,             "Molality of the second ion" },
      { PropertyId.Ion3Molality,             "Molality of the third ion" },
      { PropertyId.Ion1ActivityCoefficient,  "First single-ion activity coefficient" },
      { PropertyId.Ion2ActivityCoefficient,  "Second single-ion activity coefficient" },
      { PropertyId.Ion3ActivityCoefficient,  "Third single-ion activity coefficient" },
      { PropertyId.Electrolyte1MeanActivity, "First mean ionic activity coefficient" },
      { PropertyId.Electrolyte2MeanActivity, "Second mean ionic activity coefficient" },
      { PropertyId.OsmoticCoefficient,       "Osmotic coefficient of the solution" },
      { PropertyId.WaterActivity,            "Activity of water in the solution" },
      { PropertyId.ExcessGibbsEnergy,        "Excess Gibbs energy of the solution" }
    };

    /// <summary>
    /// Builds the label using the unit supplied by the caller. When <paramref name="unit"/>
    /// is <c>null</c> or has an empty short name, the bracketed unit is omitted.
    /// </summary>
    public static TextBlock Create(PropertyId propertyId, Calculator calculator, Unit unit = null)
    {
      MathTextBuilder builder = new();
      int componentIndex = GetComponentIndex(propertyId);
      // Indices 0 and 3 both map to Ion3Symbol; the name is used only by the molality and
      // activity-coefficient cases.
      string componentName = componentIndex switch {
        2 => calculator.Ion2Symbol,
        1 => calculator.Ion1Symbol,
        _ => calculator.Ion3Symbol
      };

      switch (propertyId) {
        case PropertyId.IonicStrength:
          builder.AddSymbol("I");
          break;

        case PropertyId.Ion1Molality:
        case PropertyId.Ion2Molality:
        case PropertyId.Ion3Molality:
          builder.AddSymbol("m");
          builder.AddText("(" + componentName + ")");
          break;

        case PropertyId.Ion1ActivityCoefficient:
        case PropertyId.Ion2ActivityCoefficient:
        case PropertyId.Ion3ActivityCoefficient:
          builder.AddSymbol("γ");
          // For example, Ion2ActivityCoefficient gives an italic γ, this subscript, then "(" +
          // Ion2Symbol + ")".
          builder.AddSubscriptText(GraphVariable.ActivitySubscript(propertyId, calculator));
          builder.AddText("(" + componentName + ")");
          break;

        case PropertyId.Electrolyte1MeanActivity:
        case PropertyId.Electrolyte2MeanActivity:
          // Electrolyte1MeanActivity has index 1 and so gets Electrolyte1Symbol;
          // Electrolyte2MeanActivity gets Electrolyte2Symbol.
          string electrolyteName = componentIndex == 1
            ? calculator.Electrolyte1Symbol
            : calculator.Electrolyte2Symbol;
          builder.AddSymbol("γ");
          builder.AddSubscriptText("±");
          builder.AddText("(" + electrolyteName + ")");
          break;

        case PropertyId.OsmoticCoefficient:
          builder.AddSymbol("φ");
          break;

        case PropertyId.WaterActivity:
          builder.AddSymbol("a");
          builder.AddSubscriptText("W");
          break;

        case PropertyId.ExcessGibbsEnergy:
          builder.AddSymbol("G");
          builder.AddSubscriptText("ex");
          break;

        default:
          // Any PropertyId without a case here throws before the tooltip lookup is reached.
          throw new System.ArgumentOutOfRangeException(nameof(propertyId), propertyId,
            "Unknown Ion Trio property.");
      }

      // Only ShortName is tested, but the unit's ToString is what goes between the brackets.
      if (unit != null && !string.IsNullOrEmpty(unit.ShortName))
        builder.AddText(string.Format(" [{0}]", unit));

      TextBlock textBlock = builder.ToTextBlock();
      // Attached after building, so every label carries the plain-language description whatever
      // its symbol.
      textBlock.ToolTip = GetDescription(propertyId);
      return textBlock;
    }

    // Convenience overload without a unit selection; no unit is appended.
    public static TextBlock Create(IonTrioPropertyRow row, Calculator calculator)
      => Create(row.PropertyId, calculator, null);

    /// <summary>
    /// Gives 1, 2 or 3 for properties tied to one ion or electrolyte, and 0 for solution-wide ones
    /// such as IonicStrength or WaterActivity.
    /// </summary>
    private static int GetComponentIndex(PropertyId propertyId) => propertyId switch {
      PropertyId.Ion1Molality
        or PropertyId.Ion1ActivityCoefficient
        or PropertyId.Electrolyte1MeanActivity => 1,
      PropertyId.Ion2Molality
        or PropertyId.Ion2ActivityCoefficient
        or PropertyId.Electrolyte2MeanActivity => 2,
      PropertyId.Ion3Molality
        or PropertyId.Ion3ActivityCoefficient => 3,
      _ => 0
    };
  }
}
