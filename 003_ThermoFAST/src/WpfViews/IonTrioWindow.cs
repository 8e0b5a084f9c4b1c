/*
 * Hosts the ion-trio calculation window, its model information dialog and shared helpers that open
 * ion or electrolyte lookup dialogs for a combo box. The main window has two tabs with hidden
 * headers, Options and Outputs, switched only through SelectTab, which also swaps which action
 * buttons are visible. Calculate commits the composition editor, pushes any focused text box into
 * its binding, runs calculator.RunSingle through ModalCalculation.Run and then shows the property
 * table on the Outputs tab. Any composition change hides the table and returns to Options, so
 * results never stay on screen for inputs they were not computed from.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using ThermoFAST.Electrolyte;
using ThermoFAST.Ion;
using ThermoFAST.IonTrio;
using ThermoFAST.Message;
using ThermoFAST.ModelSources;
using ThermoFAST.Physical;
using ThermoFAST.Utility;
using ThermoFAST.WpfControls;

namespace ThermoFAST.WpfViews;

/// <summary>
/// Lookup buttons reach their target combo box through their Tag; after a confirmed choice the
/// combo box, its bound source and the optional callback are updated in that order.
/// </summary>
internal static class IonTrioLookupHelper
{
    public static void OpenElectrolyteLookup(Window owner, object? sender, Action? onSelectionChanged)
    {
        if (!TryGetComboBox(sender, out ComboBox comboBox))
            return;

        var window = new ElectrolyteLookupWindow(owner, GetComboBoxItems<Electrolyte.Electrolyte>(comboBox));
        if (window.ShowDialog() == true && window.SelectedElectrolyte is not null)
        {
            comboBox.SelectedItem = window.SelectedElectrolyte;
            // UpdateSource pushes the new selection to the bound property now, so the model
            // already holds it when onSelectionChanged runs.
            comboBox.GetBindingExpression(Selector.SelectedItemProperty)?.UpdateSource();
            onSelectionChanged?.Invoke();
        }
    }

    public static void OpenIonLookup(Window owner, object? sender, Action? onSelectionChanged)
    {
        if (!TryGetComboBox(sender, out ComboBox comboBox))
            return;

        // The dialog searches only the ions the combo box currently offers, not every known ion.
        var window = new IonLookupWindow(owner, GetComboBoxItems<Ion.Ion>(comboBox));
        if (window.ShowDialog() == true && window.SelectedIon is not null)
        {
            comboBox.SelectedItem = window.SelectedIon;
            comboBox.GetBindingExpression(Selector.SelectedItemProperty)?.UpdateSource();
            onSelectionChanged?.Invoke();
        }
    }

    /// <summary>
    /// Succeeds only when sender is a FrameworkElement whose Tag holds a ComboBox; any other sender
    /// turns the lookup into a no-op.
    /// </summary>
    private static bool TryGetComboBox(object? sender, out ComboBox comboBox)
    {
        comboBox = null;
        if (sender is FrameworkElement element && element.Tag is ComboBox box)
        {
            comboBox = box;
            return true;
        }

        return false;
    }

    /// <summary>
    /// Prefers a typed ItemsSource; otherwise casts Items lazily, so an item that is not a T throws
    /// only when the dialog enumerates the list.
    /// </summary>
    private static IEnumerable<T> GetComboBoxItems<T>(ComboBox comboBox)
    {
        if (comboBox.ItemsSource is IEnumerable<T> items)
            return items;

        return comboBox.Items.Cast<T>();
    }
}

public partial class IonTrioWindow : Window
{
    /// <summary>
    /// Both dictionaries share the keys "Options" and "Outputs"; SelectTab assumes every tab key
    /// has a matching button.
    /// </summary>
    private readonly Dictionary<string, TabItem> tabControlLookup = [];
    private readonly Dictionary<string, IonTrioTabButton> buttonLookup = [];
    private readonly TFCalculator controller;
    private readonly Calculator calculator;
    private readonly MainWindow mainWindow;
    /// <summary>
    /// Key of the tab button currently shown as selected; SelectTab deselects it before selecting
    /// the new one, so it must always name a key of buttonLookup.
    /// </summary>
    private string currentButton;

    /// <summary>
    /// Runs the TFCalculator constructor first, then keeps the main window, which the curve button
    /// uses to open the curves window.
    /// </summary>
    public IonTrioWindow(MainWindow mainWindow)
    : this(mainWindow.Calculator)
    {
        this.mainWindow = mainWindow;
    }

    public IonTrioWindow(TFCalculator controller)
    {
        this.controller = controller;
        this.calculator = controller.IonTrioCalculator;

        InitializeComponent();

        // Anonymous object exposing the controller, calculator, curve table and user units under
        // these names for XAML bindings.
        DataContext = new
        {
            controller,
            calculator,
            ionTrioData = calculator.IonTrioCurveDataTable,
            units = controller.UserUnits
        };

        InitializeControls();
        compositionEditor.CompositionChanged += (_, _) => HideOutputs();
    }

    private void InitializeControls()
    {
        // Collapsing every tab header leaves the tab buttons as the only way to switch tabs.
        Style invisTabStyle = new();
        invisTabStyle.Setters.Add(new Setter(VisibilityProperty, Visibility.Collapsed));
        tabControl.ItemContainerStyle = invisTabStyle;

        tabControlLookup.Add("Options", tabInputs);
        tabControlLookup.Add("Outputs", tabOutputs);

        buttonLookup.Add("Options", buttonOptions);
        buttonLookup.Add("Outputs", buttonOutputs);

        // Set before SelectTab because SelectTab deselects the button named here.
        currentButton = "Options";
        SelectTab("Options");

        dataGridIonTrioData.ItemsSource = calculator.IonTrioPropertyTable.Items;

        // The table is shown only when it already has rows and the calculator marks its output
        // valid, such as when the window reopens after an earlier run.
        if (dataGridIonTrioData.Items.Count != 0 & calculator.OutputValid)
            UnhideOutputs();
        else
            dataGridIonTrioData.Visibility = Visibility.Hidden;

        PopulateInfoButtons();
    }

    private void ModelInfo_Click(object sender, RoutedEventArgs e)
    {
        var window = new IonTrioInfoWindow
        {
            Owner = this
        };
        window.ShowDialog();
    }

    public void PopulateInfoButtons()
    {
    }

    /// <summary>
    /// Walks the visual tree recursively and pushes the keyboard-focused TextBox's text into its
    /// binding; TextBox.Text normally updates its source only on lost focus, so a value still being
    /// typed would otherwise be missed.
    /// </summary>
    private void UpdateTextBoxBindingSources(DependencyObject parent)
    {
        if (parent is null)
            return;

        if (parent is TextBox textBox && textBox.IsKeyboardFocused)
            textBox.GetBindingExpression(TextBox.TextProperty)?.UpdateSource();

        for (var childIndex = 0; childIndex < VisualTreeHelper.GetChildrenCount(parent); childIndex++)
            UpdateTextBoxBindingSources(VisualTreeHelper.GetChild(parent, childIndex));
    }

    /// <summary>
    /// Unknown names throw; asking for the tab already shown returns early without touching buttons
    /// or visibility.
    /// </summary>
    public void SelectTab(string newTabName)
    {
        TabItem tabItem = null;

        if (tabControlLookup.ContainsKey(newTabName))
            tabItem = tabControlLookup[newTabName];
        else
            throw new System.Exception($"Tab {newTabName} not found!");

        if (tabItem.IsSelected)
            return;

        tabItem.IsSelected = true;
        buttonLookup[currentButton].Deselect();
        buttonLookup[newTabName].Select();
        currentButton = newTabName;

        // Options offers Calculate and Generate curves, Outputs offers Copy; Hidden keeps their
        // layout space so the button row does not shift.
        if (newTabName == "Options")
        {
            buttonGenerateCurves.Visibility = Visibility.Visible;
            buttonCalculate.Visibility = Visibility.Visible;
            buttonCopy.Visibility = Visibility.Hidden;
        }
        else // Outputs
        {
            buttonGenerateCurves.Visibility = Visibility.Hidden;
            buttonCalculate.Visibility = Visibility.Hidden;
            buttonCopy.Visibility = Visibility.Visible;
        }
    }

    /// <summary>
    /// Completion step after a run: reports the controller's messages, refreshes the output data,
    /// then always moves to Outputs, where the table stays hidden if the output is invalid.
    /// </summary>
    private void UpdateIonTrioData()
    {
        Misc.ProcessMessages(controller.Messages);
        calculator.UpdateOutputData();

        if (calculator.OutputValid)
            UnhideOutputs();

        SelectTab("Outputs");
    }

    /// <summary>
    /// Only re-shows valid output; it never hides output that is invalid.
    /// </summary>
    public void UpdateUnits()
    {
        if (calculator.OutputValid)
            UnhideOutputs();
    }

    public void HideOutputs()
    {
        dataGridIonTrioData.Visibility = Visibility.Hidden;
        buttonCopy.IsEnabled = false;
        SelectTab("Options");
    }

    public void UnhideOutputs()
    {
        dataGridIonTrioData.Visibility = Visibility.Visible;
        buttonCopy.IsEnabled = true;
    }

    /// <summary>
    /// Stays open when the composition editor cannot commit its edits; otherwise hands over to the
    /// curves window and closes this one.
    /// </summary>
    private void ButtonGenerateCurves_Click(object sender, RoutedEventArgs e)
    {
        if (!compositionEditor.CommitEdits())
            return;

        mainWindow.OpenIonTrioCurvesWindow();
        Close();
    }

    private void ButtonCalculate_Click(object sender, RoutedEventArgs e)
    {
        // prepare runs before calculate and throws to stop the run when the composition cannot be
        // committed or is incomplete; flushing bindings there lets RunSingle see every typed
        // value, and publish then shows the results.
        ModalCalculation.Run(
            owner: this,
            title: "Electrolyte Calculation",
            prepare: () =>
            {
                if (!compositionEditor.CommitEdits() || !calculator.Composition.IsComplete)
                    throw new System.InvalidOperationException("Complete the electrolyte composition before calculating.");

                UpdateTextBoxBindingSources(this);
            },
            calculate: (_, _) => calculator.RunSingle(),
            publish: UpdateIonTrioData);
    }

    private void ButtonCopy_Click(object sender, RoutedEventArgs e)
    {
        // Copies the table's text form; an empty table only reports that there is nothing to copy.
        if (calculator.IonTrioPropertyTable.Items.Count > 0)
        {
            Clipboard.SetText(calculator.IonTrioPropertyTable.ToString());
            Misc.ProcessMessage(new CopiedToClipboard());
        }
        else
        {
            Misc.ProcessMessage(new NoDataToCopy());
        }
    }

    private void ButtonClose_Click(object sender, RoutedEventArgs e)
    {
        Close();
    }

    private void Window_Closed(object sender, System.EventArgs e)
    {
        Application.Current.MainWindow?.Focus();
    }

    /// <summary>
    /// Same effect as the CompositionChanged handler attached in the constructor.
    /// </summary>
    private void Composition_Changed(object sender, System.EventArgs e)
    {
        HideOutputs();
    }
}

public partial class IonTrioInfoWindow : Window
{
    private readonly ModelSource source;

    public IonTrioInfoWindow()
    {
        InitializeComponent();

        source = SourceCatalogue.Find("2024-MAY-MAY-0");
        reference.DataContext = source;
        // A missing source makes ?. yield null, and null != true, so the reference is collapsed
        // both when no source is found and when it has no citation.
        if (source?.HasCitation != true) reference.Visibility = Visibility.Collapsed;
    }

    private void Source_Click(object sender, RoutedEventArgs e)
    {
        new SourceCitationWindow(source) { Owner = this }.ShowDialog();
    }

    private void Close_Click(object sender, RoutedEventArgs e)
    {
        Close();
    }
}
