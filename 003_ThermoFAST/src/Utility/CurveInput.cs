/*
 * Validates a point-count text box against CurveLimits for the given minimum and maximum. Only a
 * valid integer is pushed to the binding source. Anything else flags the binding as invalid and
 * keeps focus in the box.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace ThermoFAST.Utility
{
  internal static class CurveInput
  {
    // Validates a point-count textbox. An invalid value is marked as a binding
    // error before focus returns to the textbox. Returns false (and commits nothing)
    // if the rules are not met.
    public static bool CommitPointCount(
      TextBox editor, int minimum = 2,
      string label = "Number of points", int maximum = 2000)
    {
      string message = CurveLimits.PointCountError(minimum, label, maximum);
      // The tooltip states the rule whether or not the entry is valid.
      editor.ToolTip = message;

      BindingExpression binding = editor.GetBindingExpression(TextBox.TextProperty);
      if (!int.TryParse(editor.Text, out int value)
        || !CurveLimits.IsPointCountValid(value, minimum, maximum)) {
        if (binding != null)
          System.Windows.Controls.Validation.MarkInvalid(binding, new ValidationError(
            new ExceptionValidationRule(), binding, message, null));
        editor.Focus();
        return false;
      }

      if (binding != null) {
        // Clearing first removes any error marked by an earlier failed attempt; a box with no
        // binding is still reported valid.
        System.Windows.Controls.Validation.ClearInvalid(binding);
        binding.UpdateSource();
      }
      return true;
    }
  }
}
