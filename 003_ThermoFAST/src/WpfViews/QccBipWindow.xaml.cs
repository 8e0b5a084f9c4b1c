using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using ThermoFAST;
using ThermoFAST.Utility;
using ThermoFAST.Message;
using ThermoFAST.WpfControls;
namespace ThermoFAST.WpfViews {
	/// <summary>
	/// Lets the user override the quantum-corrected cubic binary interaction parameters (kij and lij) for the current mixture.
	/// </summary>
	public partial class QccBipWindow : Window {
		private readonly TFCalculator calculator;

		public QccBipWindow(TFCalculator calculator) {
			this.calculator = calculator;
			// Refreshed before the DataContext is built so the grids bind to current Items.
			calculator.UserMixture.QccBipK.Refresh();
			calculator.UserMixture.QccBipL.Refresh();
			DataContext = new {
				calculator,
				bipK = calculator.UserMixture.QccBipK.Items,
				bipL = calculator.UserMixture.QccBipL.Items
			};
			InitializeComponent();
			labelBipEditor.Content = "Binary Interaction Parameters for Quantum-Corrected Cubic Equation of State";
			buttonInfo.MessageTitle = "Quantum-Corrected Cubic Binary Interaction Parameters";
			buttonInfo.MessageBody = "The values in this table can be modified to override the ThermoFAST defaults. The modifications only apply to this mixture. Tmin and Tmax are in kelvin; zero means no limit. Outside these limits the BIP is held constant at its boundary value.";
		}

		private void ButtonBipSetClose_Click(object sender, RoutedEventArgs e) { this.Close(); }

		private void ButtonBipSetCopyData_Click(object sender, RoutedEventArgs e) {
			var data = tabItemBipK.IsSelected ? calculator.UserMixture.QccBipK.ToString() : calculator.UserMixture.QccBipL.ToString();
			// An empty ToString result means there is nothing to copy, which is reported as a
			// message and leaves the clipboard unchanged.
			if (data != "") {
				Clipboard.SetText(data);
				Misc.ProcessMessage(new CopiedToClipboard());
			}
			else
				Misc.ProcessMessage(new NoDataToCopy());
		}

		private void ButtonBipSetPasteData_Click(object sender, RoutedEventArgs e) {
			// Both grids' rows are committed so that an open cell edit is stored, and no edit is
			// left open, before the pasted text updates the table and the grid is refreshed.
			dataGridBipK.CommitEdit(DataGridEditingUnit.Row, true);
			dataGridBipL.CommitEdit(DataGridEditingUnit.Row, true);
			string text = Clipboard.GetText();
			if (tabItemBipK.IsSelected) {
				// On success the grid is redrawn to show the new values; otherwise the returned
				// error text is shown.
				if (calculator.UserMixture.QccBipK.TryUpdateFromString(text, out string error))
					dataGridBipK.Items.Refresh();
				else
					Misc.ProcessMessage(new InvalidBipClipboardData(error));
			} else {
				if (calculator.UserMixture.QccBipL.TryUpdateFromString(text, out string error))
					dataGridBipL.Items.Refresh();
				else
					Misc.ProcessMessage(new InvalidBipClipboardData(error));
			}
		}

		private void Window_Closing(object sender, CancelEventArgs e) {
			dataGridBipK.CommitEdit();
			dataGridBipL.CommitEdit();
			// Runs after the commits so the lookup includes the last edited cell.
			calculator.UserMixture.QccBipK.UpdateOverridesLookup();
			calculator.UserMixture.QccBipL.UpdateOverridesLookup();
		}

		private void ButtonRevert_Click(object sender, RoutedEventArgs e) {
			if (tabItemBipK.IsSelected) calculator.UserMixture.QccBipK.Reset();
			else calculator.UserMixture.QccBipL.Reset();
		}

		private void ButtonSetZero_Click(object sender, RoutedEventArgs e) {
			if (tabItemBipK.IsSelected) calculator.UserMixture.QccBipK.SetZero();
			else calculator.UserMixture.QccBipL.SetZero();
		}

		/// <summary>
		/// Handle unexpected but possible event where the window is closed via the system menu
		/// </summary>
		private void Window_Closed(object sender, EventArgs e) {
			Application.Current.MainWindow?.Focus();
		}

		/// <summary>
		/// Commits the current row when a grid leaves the visual tree, as on a tab switch, so an
		/// unfinished edit is kept.
		/// </summary>
		private void DataGridQccBips_Unloaded(object sender, RoutedEventArgs e) {
			((DataGrid)sender).CommitEdit(DataGridEditingUnit.Row, true);
		}
	}
}
