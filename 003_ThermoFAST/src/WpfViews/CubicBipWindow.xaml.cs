/*
 * Edits the user mixture's binary interaction parameters for the cubic equation of state, held in
 * two tables, VLE and SFE. The selected BIP type decides which tabs are enabled. Copy, Paste,
 * Revert and Set to zero act on the table whose tab is selected. Grid edits are committed before
 * pasting, when a grid unloads and when the window closes; only at closing are both tables'
 * overrides lookups rebuilt.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using ThermoFAST.Message;
using ThermoFAST.Models;
using ThermoFAST.Utility;
using ThermoFAST.WpfControls;

namespace ThermoFAST.WpfViews
{
  public partial class CubicBipWindow : Window
  {
    private readonly TFCalculator calculator;

    public CubicBipWindow(TFCalculator calculator)
    {
      this.calculator = calculator;
      // Both tables are refreshed before the anonymous DataContext below captures their Items
      // collections, which the grids bind to.
      calculator.UserMixture.CubicBipVle.Refresh();
      calculator.UserMixture.CubicBipSfe.Refresh();
      // The XAML binds to these member names (models.CubicBipType, cubicBipTypes, bipVle, bipSfe),
      // so renaming one silently breaks its binding.
      DataContext = new {
        calculator,
        models = calculator.UserModels,
        cubicBipTypes = CubicBipType.Items,
        bipVle = calculator.UserMixture.CubicBipVle.Items,
        bipSfe = calculator.UserMixture.CubicBipSfe.Items };
      InitializeComponent();
      labelBipEditor.Content = "Binary Interaction Parameters for Cubic Equation of State";
      buttonInfo.MessageTitle = "Cubic Binary Interaction Parameters";
      buttonInfo.MessageBody = "The values in this table can be modified to override the ThermoFAST defaults. "
        + "The modifications only apply to this mixture. Tmin and Tmax are in kelvin; zero means no limit. "
        + "Outside these limits the BIP is held constant at its boundary value.";
      ToggleDataGrids();
    }

    public void ToggleDataGrids()
    {
      CubicBipType type = calculator.UserModels.CubicBipType;
      // Automatic enables both tabs and selects VLE; Vle disables the SFE tab; any other type is
      // handled as SFE and disables the VLE tab.
      if (type == CubicBipType.Automatic)
      {
        tabItemBipSfe.IsEnabled = true;
        tabItemBipVle.IsEnabled = true;
        tabItemBipVle.IsSelected = true;
      }
      else if (type == CubicBipType.Vle)
      {
        tabItemBipSfe.IsEnabled = false;
        tabItemBipVle.IsEnabled = true;
        tabItemBipVle.IsSelected = true;
      }
      else // SFE
      {
        tabItemBipSfe.IsEnabled = true;
        tabItemBipVle.IsEnabled = false;
        tabItemBipSfe.IsSelected = true;
      }
    }

    private void ButtonBipSetClose_Click(object sender, RoutedEventArgs e)
    {
      Close();
    }

    private void ButtonBipSetCopyData_Click(object sender, RoutedEventArgs e)
    {
      string tabular = tabItemBipVle.IsSelected ? calculator.UserMixture.CubicBipVle.ToString() : calculator.UserMixture.CubicBipSfe.ToString();
      // An empty string from the table's ToString means there is nothing to copy, which is
      // reported instead of overwriting the clipboard.
      if (tabular != "")
      {
        Clipboard.SetText(tabular);
        Misc.ProcessMessage(new CopiedToClipboard());
      }
      else
        Misc.ProcessMessage(new NoDataToCopy());
    }

    private void ButtonBipSetPasteData_Click(object sender, RoutedEventArgs e)
    {
      // Open row edits in both grids are committed first, so the table is updated from the
      // clipboard only after every typed value has reached it and the refresh finds no open edit.
      dataGridBipVle.CommitEdit(DataGridEditingUnit.Row, true);
      dataGridBipSfe.CommitEdit(DataGridEditingUnit.Row, true);
      string clipboard = Clipboard.GetText();
      if (tabItemBipVle.IsSelected)
      {
        if (calculator.UserMixture.CubicBipVle.TryUpdateFromString(clipboard, out string errorMessage))
        {
          // On success the grid redisplays the updated rows; on failure the parser's error text is
          // shown.
          this.dataGridBipVle.Items.Refresh();
        }
        else
        {
          Misc.ProcessMessage(new InvalidBipClipboardData(errorMessage));
        }
      }
      else
      {
        if (calculator.UserMixture.CubicBipSfe.TryUpdateFromString(clipboard, out string errorMessage))
        {
          this.dataGridBipSfe.Items.Refresh();
        }
        else
        {
          Misc.ProcessMessage(new InvalidBipClipboardData(errorMessage));
        }
      }
    }

    private void Window_Closing(object sender, CancelEventArgs e)
    {
      dataGridBipVle.CommitEdit();
      dataGridBipSfe.CommitEdit();
      // Runs after the commits above so each lookup is rebuilt including an edit still open when
      // the window was closed.
      calculator.UserMixture.CubicBipVle.UpdateOverridesLookup();
      calculator.UserMixture.CubicBipSfe.UpdateOverridesLookup();
    }

    private void ButtonRevert_Click(object sender, RoutedEventArgs e)
    {
      if (tabItemBipVle.IsSelected)
      {
        calculator.UserMixture.CubicBipVle.Reset();
      }
      else
      {
        calculator.UserMixture.CubicBipSfe.Reset();
      }
    }

    private void ButtonSetZero_Click(object sender, RoutedEventArgs e)
    {
      if (tabItemBipVle.IsSelected)
      {
        calculator.UserMixture.CubicBipVle.SetZero();
      }
      else
      {
        calculator.UserMixture.CubicBipSfe.SetZero();
      }
    }

    private void Window_Closed(object sender, System.EventArgs e)
    {
      Application.Current.MainWindow?.Focus();
    }

    /// <summary>
    /// WPF unloads a grid when its tab is deselected or the window closes; committing the row here,
    /// and leaving edit mode, gets typed values into the table first.
    /// </summary>
    private void DataGridCubicBips_Unloaded(object sender, RoutedEventArgs e)
    {
      ((DataGrid)sender).CommitEdit(DataGridEditingUnit.Row, true);
    }

    private void ComboBoxCubicBipType_DropDownClosed(object sender, System.EventArgs e)
    {
      // ToggleDataGrids reads UserModels.CubicBipType, which the combo box's SelectedItem binding
      // has updated.
      ToggleDataGrids();
    }

    private void InfoButtonCubicBipType_Click(object sender, RoutedEventArgs e)
    {
      InfoButton button = sender as InfoButton;
      CubicBipType type = calculator.UserModels.CubicBipType;
      // Filled in at click time so the message describes the type currently selected.
      button.MessageBody = type.Description;
      button.MessageTitle = "Cubic BIP Type " + type.ShortName;
    }
  }
}
