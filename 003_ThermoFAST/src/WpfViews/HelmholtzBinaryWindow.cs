/*
 * Lets the user edit the current mixture's Helmholtz binary parameter items in a grid. The grid is
 * bound through an anonymous DataContext whose helmholtzBinary property is the Items collection,
 * and the parameter set is refreshed before that binding is made. Copy places the set's ToString
 * text on the clipboard. Paste runs TryUpdateFromString on the clipboard text and refreshes the
 * grid only when that succeeds. Pending cell edits are committed before a paste and again when the
 * window is closing, and only then is UpdateOverridesLookup called, so the lookup includes the
 * last edit. Revert calls Reset on the same set, and closing hands focus back to the main window
 * if there is one.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using ThermoFAST.Message;
using ThermoFAST.Utility;
using ThermoFAST.WpfControls;

namespace ThermoFAST.WpfViews {
    /// <summary>
    /// Binary parameter overlay editor window.
    /// </summary>
    public partial class HelmholtzBinaryWindow : Window {
        /// <summary>
        /// Application model used by the binary editor.
        /// </summary>
        private readonly TFCalculator calculator;

        /// <summary>
        /// Initializes binary editor.
        /// </summary>
        /// <param name="calculator">Application model.</param>
        public HelmholtzBinaryWindow(TFCalculator calculator) {
            // Store calculator.
            this.calculator = calculator;

            // Refresh data before binding.
            calculator.UserMixture.HelmholtzBinary.Refresh();

            // Set data context.
            DataContext = new { calculator, helmholtzBinary = calculator.UserMixture.HelmholtzBinary.Items };
            // DataContext is assigned before InitializeComponent, so the grid's ItemsSource
            // binding to helmholtzBinary can resolve as soon as the grid is created.
            InitializeComponent();

            // Initialize label.
            labelBipEditor.Content = "Binary Parameters for Helmholtz Fluid Model";

            // Initialize binary parameter information.
            buttonInfo.MessageTitle = "Helmholtz Binary Parameters";
            buttonInfo.MessageBody = "The values in this table can be modified to override the ThermoFAST " +
                                      "defaults. The modifications only apply to this mixture.";
        }

        /// <summary>
        /// Close button handler.
        /// </summary>
        private void ButtonClose_Click(object sender, RoutedEventArgs e) {
            // Close window.
            Close();
        }

        /// <summary>
        /// Copy data button handler.
        /// </summary>
        private void ButtonCopyData_Click(object sender, RoutedEventArgs e) {
            // Get clipboard data.
            string str = calculator.UserMixture.HelmholtzBinary.ToString();

            // An empty ToString result counts as no data, so nothing is written to the clipboard
            // and a no-data message is raised instead.
            if (str != "") {
                // Copy data to clipboard.
                Clipboard.SetText(str);
                Misc.ProcessMessage(new CopiedToClipboard());
            } else {
                Misc.ProcessMessage(new NoDataToCopy());
            }
        }

        /// <summary>
        /// Paste data button handler.
        /// </summary>
        private void ButtonPasteData_Click(object sender, RoutedEventArgs e) {
            // Make sure datagrid is not in editing more.
            dataGridHelmholtzBinary.CommitEdit();

            // Get clipboard data.
            string str = Clipboard.GetText();

            // Update binary parameters.
            if (calculator.UserMixture.HelmholtzBinary.TryUpdateFromString(str, out string errorMessage)) {
                // Refresh datagrid.
                dataGridHelmholtzBinary.Items.Refresh();
            } else {
                // The grid is refreshed only when parsing succeeds; on failure the error text from
                // TryUpdateFromString is wrapped in the message that is shown.
                Misc.ProcessMessage(new InvalidBipClipboardData(errorMessage));
            }
        }

        /// <summary>
        /// Window closing handler.
        /// </summary>
        private void Window_Closing(object sender, CancelEventArgs e) {
            // Make sure datagrid is not in editing more.
            dataGridHelmholtzBinary.CommitEdit();

            // Update overrides lookup.
            calculator.UserMixture.HelmholtzBinary.UpdateOverridesLookup();
        }

        /// <summary>
        /// Restore ThermoFAST defaults handler.
        /// </summary>
        private void ButtonRevert_Click(object sender, RoutedEventArgs e) {
            // Restore ThermoFAST defaults.
            calculator.UserMixture.HelmholtzBinary.Reset();
        }

        /// <summary>
        /// Window closed event handler.
        /// </summary>
        /// <param name="sender">Control raising the event.</param>
        /// <param name="e">Event data.</param>
        private void Window_Closed(object sender, EventArgs e) {
            // Focus main window.
            Application.Current.MainWindow?.Focus();
        }

        /// <summary>
        /// DataGrid unloaded handler.
        /// </summary>
        private void DataGridHelmholtzBinary_Unloaded(object sender, RoutedEventArgs e) {
            // Commit edit.
            ((DataGrid)sender).CommitEdit(DataGridEditingUnit.Row, true);
        }
    }
}
