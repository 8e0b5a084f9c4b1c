/*
 * When display precision changes, walks the logical and visual trees of every open window. It asks
 * the Text or Content binding of each text box, text block, content control and Run to re-read its
 * source, so displayed numbers are formatted again.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Media;

namespace ThermoFAST
{
    internal static class DisplayPrecision
    {
        // Re-reads the displayed bindings of every window when the display precision changes.
        public static void Initialize()
        {
            Validation.DisplayPrecisionChanged += (sender, e) =>
            {
                foreach (Window window in Application.Current.Windows)
                    Refresh(window, new HashSet<DependencyObject>());
            };
        }

        internal static void Refresh(DependencyObject element, HashSet<DependencyObject> visited)
        {
            // The logical and visual trees share many elements; the visited set stops each one
            // from being refreshed or walked twice.
            if (!visited.Add(element)) return;
            if (element is TextBox)
                BindingOperations.GetBindingExpressionBase(element, TextBox.TextProperty)?.UpdateTarget();
            if (element is TextBlock)
                BindingOperations.GetBindingExpressionBase(element, TextBlock.TextProperty)?.UpdateTarget();
            if (element is ContentControl)
                BindingOperations.GetBindingExpressionBase(element, ContentControl.ContentProperty)?.UpdateTarget();
            if (element is Run)
                BindingOperations.GetBindingExpressionBase(element, Run.TextProperty)?.UpdateTarget();
            // Logical children can be plain objects such as strings, and these are skipped.
            foreach (var child in LogicalTreeHelper.GetChildren(element))
                if (child is DependencyObject dependency)
                    Refresh(dependency, visited);
            // VisualTreeHelper accepts only Visual or Visual3D, so content elements such as Run
            // are walked through the logical tree alone.
            if (element is Visual || element is System.Windows.Media.Media3D.Visual3D)
            {
                int children = VisualTreeHelper.GetChildrenCount(element);
                for (int index = 0; index < children; index++)
                    Refresh(VisualTreeHelper.GetChild(element, index), visited);
            }
        }
    }
}
