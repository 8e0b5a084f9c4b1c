/*
 * Edits the mixture's CPA binary interaction parameters in a grid bound directly to the CpaBip
 * item collection. Copy serialises the table to the clipboard. Paste first commits any open cell
 * edit, then parses the clipboard text into the table and redraws the grid. Revert and zero act on
 * the collection in place. Closing commits pending edits before UpdateOverridesLookup runs, so the
 * final values are the ones registered as overrides.
 */
using System.Windows;
using System.Windows.Controls;

using ThermoFAST.Bip;
using ThermoFAST.Message;
using ThermoFAST.Utility;

namespace ThermoFAST.WpfViews
{
    public partial class CpaBipWindow : Window
    {
        private readonly TFCalculator calculator;

        public CpaBipWindow(TFCalculator calculator)
        {
            this.calculator = calculator;
            // Refresh runs before the DataContext is built, so the grid binds to the refreshed
            // Items.
            calculator.UserMixture.CpaBip.Refresh();
            // Set before InitializeComponent, so the XAML binding to "bip" resolves against this
            // anonymous object when the grid is created.
            DataContext = new
            {
                calculator = calculator,
                bip = calculator.UserMixture.CpaBip.Items
            };

            InitializeComponent();

            labelBipEditor.Content = "Binary Interaction Parameters for CPA Equation of State";
            buttonInfo.MessageTitle = "CPA Binary Interaction Parameters";
            buttonInfo.MessageBody = "The values in this table can be modified to override the ThermoFAST defaults. The modifications only apply to this mixture. Tmin and Tmax are in kelvin; zero means no limit. Outside these limits the BIP is held constant at its boundary value.";
        }

        private void ButtonBipSetClose_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void ButtonBipSetCopyData_Click(object sender, RoutedEventArgs e)
        {
            string dataString = calculator.UserMixture.CpaBip.ToString();

            // An empty serialisation shows NoDataToCopy instead of clearing the clipboard.
            if (dataString != "")
            {
                Clipboard.SetText(dataString);
                Misc.ProcessMessage(new CopiedToClipboard());
            }
            else
            {
                Misc.ProcessMessage(new NoDataToCopy());
            }
        }

        private void ButtonBipSetPasteData_Click(object sender, RoutedEventArgs e)
        {
            // Committing the row first writes any half-edited cell into the collection and ends the
            // row edit before the pasted data is applied and the grid refreshed.
            dataGridBip.CommitEdit(DataGridEditingUnit.Row, true);

            string cs = Clipboard.GetText();

            if (calculator.UserMixture.CpaBip.TryUpdateFromString(cs, out var errorMessage))
            {
                // Items.Refresh redraws the rows after the collection is updated; on failure, the
                // parser's error message is shown.
                dataGridBip.Items.Refresh();
            }
            else
            {
                Misc.ProcessMessage(new InvalidBipClipboardData(errorMessage));
            }
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            dataGridBip.CommitEdit();
            // Runs after CommitEdit, so the final cell edit is included in the rebuilt overrides.
            calculator.UserMixture.CpaBip.UpdateOverridesLookup();
        }

        private void ButtonRevert_Click(object sender, RoutedEventArgs e)
        {
            calculator.UserMixture.CpaBip.Reset();
        }

        private void ButtonSetZero_Click(object sender, RoutedEventArgs e)
        {
            calculator.UserMixture.CpaBip.SetZero();
        }

        private void Window_Closed(object sender, System.EventArgs e)
        {
            Application.Current.MainWindow?.Focus();
        }

        private void DataGridCpaBips_Unloaded(object sender, RoutedEventArgs e)
        {
            (sender as DataGrid)!.CommitEdit(DataGridEditingUnit.Row, true);
        }
    }
}
