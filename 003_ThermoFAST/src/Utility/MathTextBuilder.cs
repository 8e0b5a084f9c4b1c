/*
 * Collects runs into one TextBlock: plain text, italic symbols, subscripts sized from the block's
 * own font size, and a " / unit" suffix. Callers add pieces in display order, then take the block
 * with ToTextBlock.
 */
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using ThermoFAST.Physical;

namespace ThermoFAST.Utility
{
  /// <summary>
  /// Builds a rich-text string for labels, axis titles, toolbar buttons, etc.,
  /// consisting of plain, italic, subscript or unit-quotient runs.
  /// </summary>
  public class MathTextBuilder
  {
    // Returns font size * 0.75 for subscript runs.
    private static readonly IValueConverter subscriptFontSizeConverter = new SubscriptFontSizeConverter();

    /// <summary>
    /// Stateless, so one instance serves every builder; ConvertBack does nothing because values
    /// only flow toward the run.
    /// </summary>
    private sealed class SubscriptFontSizeConverter : IValueConverter
    {
      public object Convert(object value, System.Type targetType, object parameter, CultureInfo culture)
        => (double)value * 0.75;

      public object ConvertBack(object value, System.Type targetType, object parameter, CultureInfo culture)
        => System.Windows.Data.Binding.DoNothing;
    }

    /// <summary>
    /// ToTextBlock returns this same instance, so Add calls made afterwards change a label already
    /// handed out.
    /// </summary>
    private readonly TextBlock textBlock = new();

    public MathTextBuilder()
    {
    }

    public void AddText(string text)
    {
      textBlock.Inlines.Add(new Run(text));
    }

    public void AddSymbol(string symbol)
    {
      textBlock.Inlines.Add(new Run(symbol) { FontStyle = FontStyles.Italic });
    }

    public void AddSubscriptText(string text)
    {
      AddSubscript(text, italic: false);
    }

    public void AddSubscriptSymbol(string symbol)
    {
      AddSubscript(symbol, italic: true);
    }

    private void AddSubscript(string text, bool italic)
    {
      Run run = new(text) {
        BaselineAlignment = BaselineAlignment.Subscript,
        FontStyle = italic ? FontStyles.Italic : FontStyles.Normal
      };

      // The binding keeps subscripts at three quarters of the block's font size, even if that size
      // is inherited or changes later: 16 gives 12.
      run.SetBinding(
        TextElement.FontSizeProperty,
        new Binding("FontSize") {
          Source = textBlock,
          Converter = subscriptFontSizeConverter
        });

      textBlock.Inlines.Add(run);
    }

    public void AddUnit(Unit unit)
    {
      // InlineCollection.Add(string) wraps the text in a plain Run, so the unit is neither italic
      // nor subscripted.
      textBlock.Inlines.Add(string.Format(" / {0}", unit));
    }

    public TextBlock ToTextBlock()
    {
      return textBlock;
    }
  }
}
