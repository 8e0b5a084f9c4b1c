/*
 * Edits four sets of ECS transport binary interaction parameters for the mixture: viscosity H and
 * F, and thermal conductivity H and F. Each set is bound to its own grid in its own tab. Copy,
 * paste, revert and zero act only on the set whose tab is selected, and the final else branch
 * always targets thermal conductivity F. Paste and window closing commit all four grids first.
 * Closing then calls UpdateOverridesLookup on all four sets, in the same order as the grids, so
 * every committed edit becomes an override.
 */
using System.Windows;
using System.Windows.Controls;

using ThermoFAST.Bip;
using ThermoFAST.Message;
using ThermoFAST.Utility;

namespace ThermoFAST.WpfViews
{
    public partial class EcsBipWindow : Window
    {
        private readonly TFCalculator calculator;

        public EcsBipWindow(TFCalculator calculator)
        {
            this.calculator = calculator;
            // All four sets are refreshed before the DataContext is built, so each grid binds to
            // refreshed Items.
            calculator.UserMixture.EcsViscH.Refresh();
            calculator.UserMixture.EcsViscF.Refresh();
            calculator.UserMixture.EcsTcndH.Refresh();
            calculator.UserMixture.EcsTcndF.Refresh();
            // Property names here must match the XAML bindings bipViscH, bipViscF, bipTcndH and
            // bipTcndF. The object is assigned before InitializeComponent so the bindings resolve
            // when the grids are created.
            DataContext = new
            {
                calculator = calculator,
                bipViscH = calculator.UserMixture.EcsViscH.Items,
                bipViscF = calculator.UserMixture.EcsViscF.Items,
                bipTcndH = calculator.UserMixture.EcsTcndH.Items,
                bipTcndF = calculator.UserMixture.EcsTcndF.Items
            };

            InitializeComponent();

            labelBipEditor.Content = "Binary Interaction Parameters for Extended Corresponding States Transport Models";
            buttonInfo.MessageTitle = "ECS Binary Interaction Parameters";
            buttonInfo.MessageBody = "The values in this table can be modified to override the ThermoFAST defaults. The modifications only apply to this mixture. Tmin and Tmax are in kelvin; zero means no limit. Outside these limits the BIP is held constant at its boundary value.";
        }

        private void ButtonBipSetClose_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void ButtonBipSetCopyData_Click(object sender, RoutedEventArgs e)
        {
            string dataString;

            // The tab chain maps the selection to a set. The final else covers the thermal
            // conductivity F tab.
            if (tabItemBipViscH.IsSelected)
            {
                dataString = calculator.UserMixture.EcsViscH.ToString();
            }
            else if (tabItemBipViscF.IsSelected)
            {
                dataString = calculator.UserMixture.EcsViscF.ToString();
            }
            else if (tabItemBipTcndH.IsSelected)
            {
                dataString = calculator.UserMixture.EcsTcndH.ToString();
            }
            else
            {
                dataString = calculator.UserMixture.EcsTcndF.ToString();
            }

            // An empty serialisation shows NoDataToCopy and leaves the clipboard untouched.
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
            // All four grids are committed, not just the visible one, so no open cell edit is left
            // unwritten before the paste.
            dataGridBipViscH.CommitEdit();
            dataGridBipViscF.CommitEdit();
            dataGridBipTcndH.CommitEdit();
            dataGridBipTcndF.CommitEdit();

            string cs = Clipboard.GetText();

            if (tabItemBipViscH.IsSelected)
            {
                // On success only the matching grid is redrawn; on failure, the parser's error is
                // shown and that set is left as the parser returned it.
                if (calculator.UserMixture.EcsViscH.TryUpdateFromString(cs, out var viscHError))
                {
                    dataGridBipViscH.Items.Refresh();
                }
                else
                {
                    Misc.ProcessMessage(new InvalidBipClipboardData(viscHError));
                }
            }
            else if (tabItemBipViscF.IsSelected)
            {
                if (calculator.UserMixture.EcsViscF.TryUpdateFromString(cs, out var viscFError))
                {
                    dataGridBipViscF.Items.Refresh();
                }
                else
                {
                    Misc.ProcessMessage(new InvalidBipClipboardData(viscFError));
                }
            }
            else if (tabItemBipTcndH.IsSelected)
            {
                if (calculator.UserMixture.EcsTcndH.TryUpdateFromString(cs, out var tcndHError))
                {
                    dataGridBipTcndH.Items.Refresh();
                }
                else
                {
                    Misc.ProcessMessage(new InvalidBipClipboardData(tcndHError));
                }
            }
            else
            {
                if (calculator.UserMixture.EcsTcndF.TryUpdateFromString(cs, out var tcndFError))
                {
                    dataGridBipTcndF.Items.Refresh();
                }
                else
                {
                    Misc.ProcessMessage(new InvalidBipClipboardData(tcndFError));
                }
            }
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Every grid commits before any lookup is rebuilt, so edits in hidden tabs also reach
            // UpdateOverridesLookup.
            dataGridBipViscH.CommitEdit();
            dataGridBipViscF.CommitEdit();
            dataGridBipTcndH.CommitEdit();
            dataGridBipTcndF.CommitEdit();
            calculator.UserMixture.EcsViscH.UpdateOverridesLookup();
            calculator.UserMixture.EcsViscF.UpdateOverridesLookup();
            calculator.UserMixture.EcsTcndH.UpdateOverridesLookup();
            calculator.UserMixture.EcsTcndF.UpdateOverridesLookup();
        }

        private void ButtonRevert_Click(object sender, RoutedEventArgs e)
        {
            // Reset applies only to the set of the selected tab; the other three keep their
            // values.
            if (tabItemBipViscH.IsSelected)
            {
                calculator.UserMixture.EcsViscH.Reset();
            }
            else if (tabItemBipViscF.IsSelected)
            {
                calculator.UserMixture.EcsViscF.Reset();
            }
            else if (tabItemBipTcndH.IsSelected)
            {
                calculator.UserMixture.EcsTcndH.Reset();
            }
            else
            {
                calculator.UserMixture.EcsTcndF.Reset();
            }
        }

        private void ButtonSetZero_Click(object sender, RoutedEventArgs e)
        {
            // SetZero follows the same tab-to-set mapping as Revert.
            if (tabItemBipViscH.IsSelected)
            {
                calculator.UserMixture.EcsViscH.SetZero();
            }
            else if (tabItemBipViscF.IsSelected)
            {
                calculator.UserMixture.EcsViscF.SetZero();
            }
            else if (tabItemBipTcndH.IsSelected)
            {
                calculator.UserMixture.EcsTcndH.SetZero();
            }
            else
            {
                calculator.UserMixture.EcsTcndF.SetZero();
            }
        }

        private void Window_Closed(object sender, System.EventArgs e)
        {
            // Returns focus to the main window, if there is one, once this window has closed.
            Application.Current.MainWindow?.Focus();
        }

        private void DataGridEcsBips_Unloaded(object sender, RoutedEventArgs e)
        {
            (sender as DataGrid)!.CommitEdit(DataGridEditingUnit.Row, true);
        }

    }
}
