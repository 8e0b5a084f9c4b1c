/*
 * Drives a three-step wizard for fitting the binary interaction parameter (BIP) between two
 * built-in components: step 1 picks components, models, data type and objective, step 2 edits
 * solid-fluid or vapour-liquid equilibrium data, and step 3 runs a grid search and plots the
 * error. All inputs and results live in Calculator.TuningCalculator, which the XAML binds through
 * an anonymous DataContext, while this code-behind mostly toggles visibility and enabled state as
 * selections change. The tab headers are hidden, so only Previous and Next move between steps, and
 * tuningStep feeds the step labels. Datasets are saved and loaded as .txt files in per-type
 * subdirectories, and the combo boxes track them by file name. Prepare must run before the view is
 * used, because it assigns the components and the dataset names that later refreshes read.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media.Imaging;
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.PureFluid;
using ThermoFAST.WpfControls;
using ThermoFAST.Models;
using ThermoFAST.Tuning;
using ThermoFAST.Utility;
using ThermoFAST.Message;
using ThermoFAST.Physical;
using ThermoFAST.ModelSources;
using ThermoFAST.Mixture;
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Series;
using UIElement = System.Windows.UIElement;

namespace ThermoFAST.WpfViews
{
  public partial class TuningView : UserControl
  {
    /// <summary>
    /// Name of the SFE dataset shown in the combo box: a saved file name without extension, or
    /// unsavedTuningDataset. It is first assigned in RefreshTuningComponents, so dataset refreshes
    /// must not run before that.
    /// </summary>
    private string tuningSfeDataset;
    private string tuningVleDataset;
    /// <summary>
    /// Placeholder entry that always heads both dataset combo boxes; selecting it means the table
    /// is not tied to a file, so Save redirects to Save As and Delete is disabled.
    /// </summary>
    private const string unsavedTuningDataset = "New Tuning Dataset";
    /// <summary>
    /// Number of blank rows a data table is refilled with after being reset, cleared or extended
    /// with literature data.
    /// </summary>
    private const int defaultTuningDataRowCount = 20;
    /// <summary>
    /// Current wizard step, 1 to 3; only TuningStepLabel reads it.
    /// </summary>
    private int tuningStep;

    private TFCalculator Calculator { get; }
    /// <summary>
    /// When false, the Save BIP button stays disabled even after a grid search finds an optimum.
    /// </summary>
    private bool UserDataAvailable { get; }

    /// <summary>
    /// For example, tuningStep 2 gives "STEP 2:".
    /// </summary>
    private string TuningStepLabel => $"STEP {tuningStep}:";

    private readonly List<string> tuningSfeDatasets = new List<string>();
    private readonly List<string> tuningVleDatasets = new List<string>();
    /// <summary>
    /// Built-in components seen the last time Prepare ran; Prepare compares against it to decide
    /// whether the form must be reset.
    /// </summary>
    private readonly List<Component> tuningComponents = new List<Component>();

    public TuningView(TFCalculator calculator, bool userDataAvailable)
    {
      Calculator = calculator;
      UserDataAvailable = userDataAvailable;
      InitializeComponent();

      // The XAML bindings read these anonymous-type properties by name (for example
      // tuningCalculator.Component1), so renaming one here breaks the matching bindings without a
      // compile error.
      DataContext = new
      {
        tuningCalculator = calculator.TuningCalculator,
        tuningAlgorithms = TuningAlgorithm.Items,
        tuningObjectiveFunctions = ObjectiveFunctionType.Items,
        tuningDataTypes = DataType.Items,
        sfeTuningVariables = TuningVariable.SfeTuningVariables,
        vleTuningVariables = TuningVariable.VleTuningVariables,
        userModels = calculator.UserModels,
        solidModels = SolidModel.Items,
        cubicEosModels = FluidModel.CubicModels,
      };

      // Hide the tab strip headers.
      var hiddenTabItemStyle = new System.Windows.Style(typeof(TabItem));
      hiddenTabItemStyle.Setters.Add(new Setter(UIElement.VisibilityProperty,
          System.Windows.Visibility.Collapsed));
      // With the headers collapsed, the user cannot click a tab directly; selection changes only
      // through IsSelected in this code.
      tabControlTuning.ItemContainerStyle = hiddenTabItemStyle;
      tabControlTuningAlgorithms.ItemContainerStyle = hiddenTabItemStyle;

      // The grids show the calculator's live collections, so Clear, Add, Load and
      // PopulateFromString on those tables appear in the grids without a rebind.
      dataGridTuningSfe.ItemsSource = calculator.TuningCalculator.SfeDataTable.Items;
      dataGridTuningVleData.ItemsSource = calculator.TuningCalculator.VleDataTable.Items;
      dataGridTuningGridSearch.ItemsSource = calculator.TuningCalculator.GridSearchBipErrorTable.Items;

      infoButtonTuningObjectiveFunction.MessageTitle = "Tuning: Objective Function";
      infoButtonTuningObjectiveFunction.MessageBody = "The objective function measures how well the model fits the given measurement data. The goal of the tuning procedure is to minimize the objective function.";
      infoButtonTuningVariable.MessageTitle = "Tuning: Tuning Variable";
      infoButtonTuningVariable.MessageBody = "The tuning variable is the quantity whose measured and calculated values are compared when evaluating the objective function.";

      // Initialize the BIP tuning tab to its first step.
      ShowParameters();

      // These set the initial visibility of the model inputs, calculate buttons and VLE columns
      // from the calculator's current selections, the same work the drop-down handlers repeat when
      // a selection changes.
      ToggleTuningInputsEnabled();
      ToggleSfeTuningVariable();
      ToggleTuningVleColumns();
      RefreshDataGridHeaders();
    }

    /// <summary>
    /// Returns the wizard to step 1 and hides what only makes sense after a data calculation: the
    /// calculated SFE columns and the literature Source column.
    /// </summary>
    private void ShowParameters()
    {
      tabTuningParameters.IsSelected = true;
      tuningStep = 1;

      HideTuningCalculatedColumns();
      colTuningSfeSource.Visibility = Visibility.Hidden;

      // On the parameters tab this disables Previous and enables Next.
      ToggleTuningButtonsEnabled();
    }

    /// <summary>
    /// Called before the view is shown, so the component lists follow the mixture edited elsewhere
    /// in the program.
    /// </summary>
    internal void Prepare()
    {
      // Only built-in components take part; other component kinds in the mixture are filtered out.
      var components = Calculator.UserMixture.Items.Select(row => row.FluidComponent).Where(component => component is BuiltinComponent).ToList();

      // If the components have changed since this tab was last opened, reset the form to its default values.
      if (!tuningComponents.SequenceEqual(components))
      {
        // The indexing below expects at least two built-in components; with fewer, the list
        // indexer throws.
        tuningComponents.Clear();
        tuningComponents.AddRange(components);

        Calculator.TuningCalculator.Component1 = tuningComponents[0];
        Calculator.TuningCalculator.Component2 = tuningComponents[1];

        // RefreshTuningComponents also empties both data tables and marks both datasets unsaved,
        // so a change of components discards entered data.
        RefreshTuningComponents();
        ResetTuningOutput();

        ShowParameters();
      }

      // Changes on the Combine tab can change the current BIP while Tuning is open.
      textBoxTuningCurrentBipValue.GetBindingExpression(TextBox.TextProperty)?.UpdateTarget();
    }

    /// <summary>
    /// Internal so the headers can be rebuilt when the user's units change; each header is a symbol
    /// with subscript i plus the current unit, and the header style adds a hover description.
    /// </summary>
    internal void RefreshDataGridHeaders()
    {
      // Tuning SFE data table headers
      colTuningSfeWeight.Header = MathText.SymbolIndexed("w", "i", null);
      colTuningSfeWeight.HeaderStyle = Misc.GetMouseoverHeaderStyle("Data Point Weighting Factor");

      colTuningSfeTemperature.Header = MathText.SymbolIndexed("T", "i", Calculator.UserUnits.TemperatureUnit);
      colTuningSfeTemperature.HeaderStyle = Misc.GetMouseoverHeaderStyle("Solid Formation Temperature");

      colTuningSfePressure.Header = MathText.SymbolIndexed("p", "i", Calculator.UserUnits.PressureUnit);
      colTuningSfePressure.HeaderStyle = Misc.GetMouseoverHeaderStyle("Pressure");

      colTuningSfeComposition1.Header = MathText.SymbolDoubleIndexed("x", 1, "i", Calculator.UserUnits.CompositionUnit);
      colTuningSfeComposition1.HeaderStyle = Misc.GetMouseoverHeaderStyle("Component 1 Fluid Fraction");
      colTuningSfeComposition2.Header = MathText.SymbolDoubleIndexed("x", 2, "i", Calculator.UserUnits.CompositionUnit);
      colTuningSfeComposition2.HeaderStyle = Misc.GetMouseoverHeaderStyle("Component 2 Fluid Fraction");

      colTuningSfeCalculatedTemperature.Header = MathText.SymbolIndexed("T̂", "i",  Calculator.UserUnits.TemperatureUnit);

      colTuningSfeCalculatedTemperature.HeaderStyle = Misc.GetMouseoverHeaderStyle("Calculated Solid Formation Temperature");

      colTuningSfeTemperatureResidual.Header = MathText.DeltaSymbolIndexed("T", "i", Calculator.UserUnits.TemperatureUnit);

      colTuningSfeTemperatureResidual.HeaderStyle = Misc.GetMouseoverHeaderStyle("Temperature Residual (Calculated - Measured)");

      colTuningSfeCalculatedSolubility.Header = MathText.SymbolDoubleIndexed("x̂", 2, "i", Calculator.UserUnits.CompositionUnit);

      colTuningSfeCalculatedSolubility.HeaderStyle = Misc.GetMouseoverHeaderStyle("Calculated Solubility of Component 2 in Component 1");


      colTuningSfeSolubilityResidual.Header = MathText.DeltaSymbolDoubleIndexed("x̂", 2, "i", Calculator.UserUnits.CompositionUnit);

      colTuningSfeSolubilityResidual.HeaderStyle = Misc.GetMouseoverHeaderStyle("Solubility Residual (Calculated - Measured)");

      // Tuning VLE data table headers
      colTuningVleDataWeight.Header = MathText.SymbolIndexed("w", "i", null);
      colTuningVleDataWeight.HeaderStyle = Misc.GetMouseoverHeaderStyle("Data Point Weighting Factor");
      colTuningVleDataTemperature.Header = MathText.SymbolIndexed("T", "i", Calculator.UserUnits.TemperatureUnit);
      colTuningVleDataTemperature.HeaderStyle = Misc.GetMouseoverHeaderStyle("Temperature");
      colTuningVleDataPressure.Header = MathText.SymbolIndexed("p", "i", Calculator.UserUnits.PressureUnit);
      colTuningVleDataPressure.HeaderStyle = Misc.GetMouseoverHeaderStyle("Pressure");

      colTuningVleDataLiquidComposition1.Header = MathText.SymbolDoubleIndexed("x", 1, "i", Calculator.UserUnits.CompositionUnit);
      colTuningVleDataLiquidComposition1.HeaderStyle = Misc.GetMouseoverHeaderStyle("Component 1 Liquid Fraction");
      colTuningVleDataLiquidComposition2.Header = MathText.SymbolDoubleIndexed("x", 2, "i", Calculator.UserUnits.CompositionUnit);
      colTuningVleDataLiquidComposition2.HeaderStyle = Misc.GetMouseoverHeaderStyle("Component 2 Liquid Fraction");
      colTuningVleDataVapourComposition1.Header = MathText.SymbolDoubleIndexed("y", 1, "i", Calculator.UserUnits.CompositionUnit);
      colTuningVleDataVapourComposition1.HeaderStyle = Misc.GetMouseoverHeaderStyle("Component 1 Vapour Fraction");
      colTuningVleDataVapourComposition2.Header = MathText.SymbolDoubleIndexed("y", 2, "i", Calculator.UserUnits.CompositionUnit);
      colTuningVleDataVapourComposition2.HeaderStyle = Misc.GetMouseoverHeaderStyle("Component 2 Vapour Fraction");
      colTuningVleDataOverallComposition1.Header = MathText.SymbolDoubleIndexed("z", 1, "i", Calculator.UserUnits.CompositionUnit);
      colTuningVleDataOverallComposition1.HeaderStyle = Misc.GetMouseoverHeaderStyle("Component 1 Overall Fraction");
      colTuningVleDataOverallComposition2.Header = MathText.SymbolDoubleIndexed("z", 2, "i", Calculator.UserUnits.CompositionUnit);
      colTuningVleDataOverallComposition2.HeaderStyle = Misc.GetMouseoverHeaderStyle("Component 2 Overall Fraction");
    }

    private void ResetTuningOutput()
    {
      // Clears calculator results; the grid-search table and plot are hidden below so old output
      // is not shown against new inputs.
      Calculator.TuningCalculator.Clear();
      // Hide the calculation output.
      gridTuningGridSearchOutput.Visibility = System.Windows.Visibility.Hidden;
      gridTuningGridSearchOptimalBip.Visibility = System.Windows.Visibility.Hidden;

      // Disable refinement and publishing of the calculation output.
      buttonTuningGridSearchRefine.IsEnabled = false;
      buttonTuningGridSearchSave.IsEnabled = false;
    }

    #region Tuning SFE and VLE Datasets

    /// <summary>
    /// Lists every .txt file in the SFE subdirectory as a dataset name. The placeholder always
    /// comes first, so an empty or missing directory still leaves one selectable entry.
    /// </summary>
    private void RefreshTuningSfeDatasets()
    {
      tuningSfeDatasets.Clear();
      string subdirectory = Calculator.TuningSfeDatasetSubdirectory;
      if (Directory.Exists(subdirectory))
      {
        foreach (string file in Directory.GetFiles(subdirectory, "*.txt"))
        {
          tuningSfeDatasets.Add(Path.GetFileNameWithoutExtension(file));
        }
      }

      var comboBoxItems = new List<string> { unsavedTuningDataset };
      foreach (string dataset in tuningSfeDatasets)
      {
        comboBoxItems.Add(dataset);
      }

      comboBoxTuningSfeDataset.ItemsSource = comboBoxItems;
      // tuningSfeDataset must already be set; a name that is not in the list leaves the combo box
      // without a selection.
      comboBoxTuningSfeDataset.SelectedItem = tuningSfeDataset;

      // Save and Delete only make sense for a dataset backed by a file.
      bool savedDataset = !tuningSfeDataset.Equals(unsavedTuningDataset);
      buttonTuningSfeDatasetSave.IsEnabled = savedDataset;
      buttonTuningSfeDatasetDelete.IsEnabled = savedDataset;
    }

    /// <summary>
    /// Returns false only if the Save As dialog was cancelled; a named dataset is overwritten in
    /// place under the SFE subdirectory.
    /// </summary>
    private bool TuningSfeDatasetSave(string dataset)
    {
      if (dataset.Equals(unsavedTuningDataset))
      {
        return TuningSfeDatasetSaveAs();
      }

      Calculator.TuningCalculator.SfeDataTable.Save(Path.Combine(Calculator.TuningSfeDatasetSubdirectory, dataset + ".txt"));
      tuningSfeDataset = dataset;
      return true;
    }

    /// <summary>
    /// Creates the dataset directory and its subdirectory if needed, suggests the first free
    /// default name and asks the user for a path. For example, if "SFE Dataset 1.txt" and "SFE
    /// Dataset 2.txt" exist, the suggestion is "SFE Dataset 3.txt".
    /// </summary>
    private string GetTuningSfeDatasetFileName()
    {
      var directoryCreated = false;
      string directory = TFCalculator.TuningSfeDatasetDirectory;
      if (!Directory.Exists(directory))
      {
        Directory.CreateDirectory(directory);
        directoryCreated = true;
      }

      var loginDirectoryCreated = false;
      string loginDirectory = Calculator.TuningSfeDatasetSubdirectory;
      if (!Directory.Exists(loginDirectory))
      {
        Directory.CreateDirectory(loginDirectory);
        loginDirectoryCreated = true;
      }

      int i = 0;
      string path;
      do
      {
        i++;
        path = Path.Combine(loginDirectory, "SFE Dataset " + i + ".txt");
      } while (File.Exists(path));

      // A null result is treated as a cancelled dialog.
      path = Misc.GetTextFileName(path, Window.GetWindow(this));
      if (path == null)
      {
        // Directories created only for this dialog are removed again, the subdirectory first,
        // because a non-recursive Directory.Delete fails on a directory that still has contents.
        if (loginDirectoryCreated)
        {
          Directory.Delete(loginDirectory);
        }

        if (directoryCreated)
        {
          Directory.Delete(directory);
        }
      }
      return path;
    }

    /// <summary>
    /// The dataset name is taken from the chosen file name, and the list is rebuilt so the new file
    /// appears and is selected.
    /// </summary>
    private bool TuningSfeDatasetSaveAs()
    {
      string path = GetTuningSfeDatasetFileName();
      if (path == null)
      {
        return false;
      }

      Calculator.TuningCalculator.SfeDataTable.Save(path);
      tuningSfeDataset = Path.GetFileNameWithoutExtension(path);
      RefreshTuningSfeDatasets();
      return true;
    }

    /// <summary>
    /// VLE counterpart of RefreshTuningSfeDatasets, with the same placeholder-first list and
    /// Save/Delete enabling.
    /// </summary>
    private void RefreshTuningVleDatasets()
    {
      tuningVleDatasets.Clear();
      string directory = Calculator.TuningVleDatasetSubdirectory;
      if (Directory.Exists(directory))
      {
        foreach (string file in Directory.GetFiles(directory, "*.txt"))
        {
          tuningVleDatasets.Add(Path.GetFileNameWithoutExtension(file));
        }
      }

      var comboBoxItems = new List<string> { unsavedTuningDataset };
      foreach (string dataset in tuningVleDatasets)
      {
        comboBoxItems.Add(dataset);
      }

      comboBoxTuningVleDataset.ItemsSource = comboBoxItems;
      comboBoxTuningVleDataset.SelectedItem = tuningVleDataset;

      bool savedDataset = !tuningVleDataset.Equals(unsavedTuningDataset);
      buttonTuningVleDatasetSave.IsEnabled = savedDataset;
      buttonTuningVleDatasetDelete.IsEnabled = savedDataset;
    }

    /// <summary>
    /// VLE counterpart of TuningSfeDatasetSave; the placeholder redirects to Save As.
    /// </summary>
    private bool TuningVleDatasetSave(string dataset)
    {
      if (dataset.Equals(unsavedTuningDataset))
      {
        return TuningVleDatasetSaveAs();
      }

      Calculator.TuningCalculator.VleDataTable.Save(Path.Combine(Calculator.TuningVleDatasetSubdirectory, dataset + ".txt"));
      tuningVleDataset = dataset;
      return true;
    }

    /// <summary>
    /// VLE counterpart of GetTuningSfeDatasetFileName, suggesting the first free "VLE Dataset
    /// N.txt" and removing directories it created if the dialog returns null.
    /// </summary>
    private string GetTuningVleDatasetFileName()
    {
      var directoryCreated = false;
      string directory = TFCalculator.TuningVleDatasetDirectory;
      if (!Directory.Exists(directory))
      {
        Directory.CreateDirectory(directory);
        directoryCreated = true;
      }

      var loginDirectoryCreated = false;
      string loginDirectory = Calculator.TuningVleDatasetSubdirectory;
      if (!Directory.Exists(loginDirectory))
      {
        Directory.CreateDirectory(loginDirectory);
        loginDirectoryCreated = true;
      }

      int i = 0;
      string path;
      do
      {
        i++;
        path = Path.Combine(loginDirectory, "VLE Dataset " + i + ".txt");
      } while (File.Exists(path));

      path = Misc.GetTextFileName(path, Window.GetWindow(this));
      if (path == null)
      {
        if (loginDirectoryCreated)
        {
          Directory.Delete(loginDirectory);
        }

        if (directoryCreated)
        {
          Directory.Delete(directory);
        }
      }
      return path;
    }

    /// <summary>
    /// Returns false if no path was chosen; otherwise saves, adopts the file name as the dataset
    /// name and refreshes the list.
    /// </summary>
    private bool TuningVleDatasetSaveAs()
    {
      string path = GetTuningVleDatasetFileName();
      if (path == null)
      {
        return false;
      }

      Calculator.TuningCalculator.VleDataTable.Save(path);
      tuningVleDataset = Path.GetFileNameWithoutExtension(path);
      RefreshTuningVleDatasets();
      return true;
    }

    #endregion

    /// <summary>
    /// Each combo box lists every component except the one picked in the other box, so the same
    /// component cannot be chosen twice. For example, with A, B, C and Component1 = A, Component2 =
    /// B, list 1 is {A, C} and list 2 is {B, C}.
    /// </summary>
    private void RefreshTuningComponents()
    {
      List<Component> components1 = new List<Component>();
      List<Component> components2 = new List<Component>();
      foreach (Component component in tuningComponents)
      {
        if (component != Calculator.TuningCalculator.Component2)
        {
          components1.Add(component);
        }

        if (component != Calculator.TuningCalculator.Component1)
        {
          components2.Add(component);
        }
      }

      // The selections are read before ItemsSource is replaced, because replacing the items can
      // clear SelectedItem, and the SelectedItem binding would then write that back to the
      // calculator.
      var component1 = Calculator.TuningCalculator.Component1;
      var component2 = Calculator.TuningCalculator.Component2;
      comboBoxTuningComponent1.ItemsSource = components1;
      comboBoxTuningComponent2.ItemsSource = components2;
      // SetCurrentValue restores the selection without replacing the XAML binding on SelectedItem.
      comboBoxTuningComponent1.SetCurrentValue(Selector.SelectedItemProperty, component1);
      comboBoxTuningComponent2.SetCurrentValue(Selector.SelectedItemProperty, component2);

      // Data entered for the old pair no longer applies, so both tables restart with blank rows
      // and are detached from any saved dataset. The dataset names are set before the refreshes,
      // which read them.
      Calculator.TuningCalculator.SfeDataTable.Clear();
      Calculator.TuningCalculator.VleDataTable.Clear();
      Calculator.TuningCalculator.SfeDataTable.Add(defaultTuningDataRowCount);
      Calculator.TuningCalculator.VleDataTable.Add(defaultTuningDataRowCount);
      tuningSfeDataset = unsavedTuningDataset;
      tuningVleDataset = unsavedTuningDataset;
      RefreshTuningSfeDatasets();
      RefreshTuningVleDatasets();
    }

    /// <summary>
    /// Shows the solid-model inputs and the SFE tuning-variable picker only for solid-fluid data,
    /// and the VLE picker otherwise; the two pickers share one grid cell, so exactly one is
    /// visible.
    /// </summary>
    private void ToggleTuningInputsEnabled()
    {
      if (Calculator.TuningCalculator.DataType == DataType.SolidFluidEquilibrium)
      {
        labelTuningSolidModel.Visibility = System.Windows.Visibility.Visible;
        comboBoxTuningSolidModel.Visibility = System.Windows.Visibility.Visible;
        infoButtonTuningSolidModel.Visibility = System.Windows.Visibility.Visible;

        comboBoxSfeTuningVariable.Visibility = System.Windows.Visibility.Visible;
        descriptionSfeTuningVariable.Visibility = System.Windows.Visibility.Visible;
        comboBoxVleTuningVariable.Visibility = System.Windows.Visibility.Hidden;
        descriptionVleTuningVariable.Visibility = System.Windows.Visibility.Hidden;
      }
      else
      {
        labelTuningSolidModel.Visibility = System.Windows.Visibility.Hidden;
        comboBoxTuningSolidModel.Visibility = System.Windows.Visibility.Hidden;
        infoButtonTuningSolidModel.Visibility = System.Windows.Visibility.Hidden;

        comboBoxSfeTuningVariable.Visibility = System.Windows.Visibility.Hidden;
        descriptionSfeTuningVariable.Visibility = System.Windows.Visibility.Hidden;
        comboBoxVleTuningVariable.Visibility = System.Windows.Visibility.Visible;
        descriptionVleTuningVariable.Visibility = System.Windows.Visibility.Visible;
      }
    }

    /// <summary>
    /// Calculated columns from the previous variable are hidden, and only the calculate button that
    /// matches the chosen SFE variable is shown.
    /// </summary>
    private void ToggleSfeTuningVariable()
    {
      ToggleTuningEquationImage();

      HideTuningCalculatedColumns();
      if (Calculator.TuningCalculator.SfeTuningVariable == TuningVariable.SolidFormationTemperature)
      {
        buttonTuningSfeCalculateTemperature.Visibility = System.Windows.Visibility.Visible;
        buttonTuningSfeCalculateSolubility.Visibility = System.Windows.Visibility.Hidden;
      }
      else
      {
        buttonTuningSfeCalculateTemperature.Visibility = System.Windows.Visibility.Hidden;
        buttonTuningSfeCalculateSolubility.Visibility = System.Windows.Visibility.Visible;
      }
    }

    /// <summary>
    /// The equation image path is built from three acronyms in the form
    /// eqn_&lt;data&gt;_&lt;objective&gt;_&lt;variable&gt;.png, so every combination offered in the
    /// pickers needs a matching resource image. The objective acronym also labels the optimum
    /// output and the grid-search error column.
    /// </summary>
    private void ToggleTuningEquationImage()
    {
      var dataType = Calculator.TuningCalculator.DataType.Acronym;
      var objectiveFunction = Calculator.TuningCalculator.ObjectiveFunctionType.Acronym;
      var tuningVariable = Calculator.TuningCalculator.TuningVariable.Acronym;
      imageTuningObjectiveFunction.Source = new BitmapImage(new Uri(@"/Resources/Images/Math/eqn_" + dataType + "_" + objectiveFunction + "_" + tuningVariable + ".png", UriKind.Relative));
      labelTuningObjectiveFunction.Content = Calculator.TuningCalculator.ObjectiveFunctionType.Acronym + ":";
      labelTuningObjectiveFunctionChange.Content = Calculator.TuningCalculator.ObjectiveFunctionType.Acronym + " - Prev:";
      colTuningGridSearchError.Header = Calculator.TuningCalculator.ObjectiveFunctionType.Acronym;
    }

    /// <summary>
    /// For a component-1 variable, the component-1 columns are always shown and the component-2
    /// columns only when "Show both components" is checked; component 2 mirrors this. Any other
    /// variable leaves the column visibility unchanged.
    /// </summary>
    private void ToggleTuningVleColumns()
    {
      TuningVariable vleTuningVariable = Calculator.TuningCalculator.VleTuningVariable;
      var showData = Calculator.TuningCalculator.VleShowBothComponents ? System.Windows.Visibility.Visible : System.Windows.Visibility.Hidden;
      if (vleTuningVariable == TuningVariable.LiquidFractionComponent1 || vleTuningVariable == TuningVariable.VapourFractionComponent1 || vleTuningVariable == TuningVariable.LiquidAndVapourFractionsComponent1)
      {
        colTuningVleDataLiquidComposition1.Visibility = System.Windows.Visibility.Visible;
        colTuningVleDataVapourComposition1.Visibility = System.Windows.Visibility.Visible;
        colTuningVleDataOverallComposition1.Visibility = System.Windows.Visibility.Visible;
        colTuningVleDataLiquidComposition2.Visibility = showData;
        colTuningVleDataVapourComposition2.Visibility = showData;
        colTuningVleDataOverallComposition2.Visibility = showData;
      }
      else if (vleTuningVariable == TuningVariable.LiquidFractionComponent2 || vleTuningVariable == TuningVariable.VapourFractionComponent2 || vleTuningVariable == TuningVariable.LiquidAndVapourFractionsComponent2)
      {
        colTuningVleDataLiquidComposition1.Visibility = showData;
        colTuningVleDataVapourComposition1.Visibility = showData;
        colTuningVleDataOverallComposition1.Visibility = showData;
        colTuningVleDataLiquidComposition2.Visibility = System.Windows.Visibility.Visible;
        colTuningVleDataVapourComposition2.Visibility = System.Windows.Visibility.Visible;
        colTuningVleDataOverallComposition2.Visibility = System.Windows.Visibility.Visible;
      }
    }

    /// <summary>
    /// Previous is disabled on step 1 and Next on step 3.
    /// </summary>
    private void ToggleTuningButtonsEnabled()
    {
      buttonTuningPrevious.IsEnabled = !tabTuningParameters.IsSelected;
      buttonTuningNext.IsEnabled = !tabTuningCalculation.IsSelected;
    }

    private void HideTuningCalculatedColumns()
    {
      colTuningSfeCalculatedTemperature.Visibility = System.Windows.Visibility.Hidden;
      colTuningSfeTemperatureResidual.Visibility = System.Windows.Visibility.Hidden;
      colTuningSfeCalculatedSolubility.Visibility = System.Windows.Visibility.Hidden;
      colTuningSfeSolubilityResidual.Visibility = System.Windows.Visibility.Hidden;
    }

    /// <summary>
    /// Fills the info button's message from the equation of state selected when it is clicked.
    /// </summary>
    private void InfoButtonTuningEosModel_Click(object sender, RoutedEventArgs e)
    {
      var button = sender as InfoButton;
      var model = comboBoxTuningEosModel.SelectedItem as FluidModel;
      button.MessageBody = model.Description;
      button.MessageTitle = "Equation of State: " + model.Name;
    }

    /// <summary>
    /// Fills the info button's message from the solid model selected when it is clicked.
    /// </summary>
    private void InfoButtonTuningSolidModel_Click(object sender, RoutedEventArgs e)
    {
      var button = sender as InfoButton;
      var model = comboBoxTuningSolidModel.SelectedItem as SolidModel;
      button.MessageBody = model.Description;
      button.MessageTitle = "Solid Model: " + model.Name;
    }

    /// <summary>
    /// Moves back one step; step 2 is whichever data tab matches the data type.
    /// </summary>
    private void ButtonTuningPrevious_Click(object sender, RoutedEventArgs e)
    {
      if (tabTuningParameters.IsSelected)
      {
        return;
      }

      // From either data tab, Previous always returns to the parameters tab.
      if (tabTuningSfeData.IsSelected || tabTuningVleData.IsSelected)
      {
        tuningStep = 1;
        tabTuningParameters.IsSelected = true;
      }
      else
      {
        // Discard any stale calculation output when leaving the calculation step.
        ResetTuningOutput();
        tuningStep = 2;
        if (Calculator.TuningCalculator.DataType == DataType.VapourLiquidEquilibrium)
        {
          tabTuningVleData.IsSelected = true;
          labelTuningVleDataStep.Content = TuningStepLabel;
        }
        else
        {
          tabTuningSfeData.IsSelected = true;
          labelTuningSfeDataStep.Content = TuningStepLabel;
        }
      }

      ToggleTuningButtonsEnabled();
    }

    /// <summary>
    /// Moves forward one step; from the parameters tab, the data type decides whether the VLE or
    /// the SFE data tab follows.
    /// </summary>
    private void ButtonTuningNext_Click(object sender, RoutedEventArgs e)
    {
      if (tabTuningCalculation.IsSelected)
      {
        return;
      }

      if (tabTuningParameters.IsSelected)
      {
        tuningStep = 2;
        if (Calculator.TuningCalculator.DataType == DataType.VapourLiquidEquilibrium)
        {
          tabTuningVleData.IsSelected = true;
          labelTuningVleDataStep.Content = TuningStepLabel;
        }
        else
        {
          tabTuningSfeData.IsSelected = true;
          labelTuningSfeDataStep.Content = TuningStepLabel;
        }
      }
      else
      {
        tuningStep = 3;
        tabTuningCalculation.IsSelected = true;
        labelTuningCalculationStep.Content = TuningStepLabel;
      }

      ToggleTuningButtonsEnabled();
    }

    /// <summary>
    /// Asks for confirmation only when the table has data, then refills it with blank rows;
    /// calculated and Source columns are hidden because their values are gone.
    /// </summary>
    private void ButtonTuningSfeClearAll_Click(object sender, RoutedEventArgs e)
    {
      TuningDataTable sfeDataTable = Calculator.TuningCalculator.SfeDataTable;
      if (!sfeDataTable.IsEmpty && Misc.ProcessMessage(new ClearTable()) == MessageBoxResult.Yes)
      {
        HideTuningCalculatedColumns();
        colTuningSfeSource.Visibility = Visibility.Hidden;
        sfeDataTable.Clear();
        sfeDataTable.Add(defaultTuningDataRowCount);
      }
    }

    /// <summary>
    /// VLE version of Clear All; the table is refilled with the default number of blank rows after
    /// confirmation.
    /// </summary>
    private void ButtonTuningVleDataClearAll_Click(object sender, RoutedEventArgs e)
    {
      TuningDataTable vleDataTable = Calculator.TuningCalculator.VleDataTable;
      if (!vleDataTable.IsEmpty && Misc.ProcessMessage(new ClearTable()) == MessageBoxResult.Yes)
      {
        vleDataTable.Clear();
        vleDataTable.Add(defaultTuningDataRowCount);
      }
    }

    /// <summary>
    /// Copies the table's text form to the clipboard and confirms with a message.
    /// </summary>
    private void ButtonTuningSfeCopyData_Click(object sender, RoutedEventArgs e)
    {
      Clipboard.SetText(Calculator.TuningCalculator.SfeDataTable.ToString());
      Misc.ProcessMessage(new CopiedToClipboard());
    }

    private void ButtonTuningVleDataCopyData_Click(object sender, RoutedEventArgs e)
    {
      Clipboard.SetText(Calculator.TuningCalculator.VleDataTable.ToString());
      Misc.ProcessMessage(new CopiedToClipboard());
    }

    /// <summary>
    /// By the time the drop-down closes, the SelectedItem binding has already updated the
    /// calculator; the refresh rebuilds both lists and resets the data tables.
    /// </summary>
    private void ComboBoxTuningComponent1_DropDownClosed(object sender, EventArgs e)
    {
      RefreshTuningComponents();
    }

    private void ComboBoxTuningComponent2_DropDownClosed(object sender, EventArgs e)
    {
      RefreshTuningComponents();
    }

    /// <summary>
    /// An empty clipboard does nothing. Otherwise the table parses the text, and any messages
    /// queued while parsing are shown afterwards.
    /// </summary>
    private void ButtonTuningSfePasteData_Click(object sender, RoutedEventArgs e)
    {
      var clipboardData = Clipboard.GetText();
      if (clipboardData != "")
      {
        // Pasted rows have no calculated values yet, so the result columns are hidden.
        HideTuningCalculatedColumns();
        Calculator.TuningCalculator.SfeDataTable.PopulateFromString(clipboardData);
        Misc.ProcessMessages(Calculator.Messages);
      }
    }

    private void ButtonTuningVleDataPasteData_Click(object sender, RoutedEventArgs e)
    {
      var clipboardData = Clipboard.GetText();
      if (clipboardData != "")
      {
        Calculator.TuningCalculator.VleDataTable.PopulateFromString(clipboardData);
        Misc.ProcessMessages(Calculator.Messages);
      }
    }

    /// <summary>
    /// Appends one blank row to the SFE table.
    /// </summary>
    private void ButtonTuningSfeAddRow_Click(object sender, RoutedEventArgs e)
    {
      Calculator.TuningCalculator.SfeDataTable.Add(1);
    }

    /// <summary>
    /// Appends one blank row to the VLE table.
    /// </summary>
    private void ButtonTuningVleDataAddRow_Click(object sender, RoutedEventArgs e)
    {
      Calculator.TuningCalculator.VleDataTable.Add(1);
    }

    /// <summary>
    /// Shared runner for all tuning calculations: the prepare step commits inputs, calculate does
    /// the work, the publish step finalises and calls publish, and reportMessages moves queued messages
    /// into the progress display.
    /// </summary>
    private void RunTuningCalculation(string title, System.ComponentModel.DoWorkEventHandler calculate, Action publish, bool gridSearch = false)
    {
      // Invoke the calculation method.
      ModalCalculation.Run(Window.GetWindow(this), title, prepare: () =>
      {
        // Commit any data-table cells or rows the user was still editing; otherwise
        // the calculation would run on stale data. Abort if the table has invalid
        // input, which leaves the input cell focused.
        foreach (var table in new[] { dataGridTuningSfe, dataGridTuningVleData })
        {
          // Commits the pending cell edit, then the row edit; if either fails, the thrown
          // exception aborts the run before BeforeAsync.
          if (!table.CommitEdit(DataGridEditingUnit.Cell, true) ||
              !table.CommitEdit(DataGridEditingUnit.Row, true))
          {
            throw new InvalidOperationException(
                "Correct the data-table input before calculating.");
          }
        }

        // Commit the grid-search inputs the user may still have focused.
        foreach (var textBox in new[] { textBoxTuningGridSearchBipMin,
            textBoxTuningGridSearchBipMax, textBoxTuningGridSearchBipCount })
        {
          // TextBox text bindings write back when focus is lost by default, so a value still being
          // typed is pushed to the calculator here, and only when it has changed.
          var binding = textBox.GetBindingExpression(TextBox.TextProperty);
          if (binding?.IsDirty == true)
            binding.UpdateSource();
        }

        // Only the grid search replaces the plotted output, so only it hides the previous result
        // and disables Refine and Save BIP.
        if (gridSearch)
        {
          // Hide the calculation output.
          gridTuningGridSearchOutput.Visibility = System.Windows.Visibility.Hidden;
          gridTuningGridSearchOptimalBip.Visibility = System.Windows.Visibility.Hidden;

          // Disable refinement and publishing of the calculation output.
          buttonTuningGridSearchRefine.IsEnabled = buttonTuningGridSearchSave.IsEnabled = false;
        }

        // BeforeAsync is called only after every input has been committed; AfterAsync in the
        // publish callback closes the pair before publish reads the results.
        Calculator.TuningCalculator.BeforeAsync();
      }, calculate, publish: () =>
      {
        Calculator.TuningCalculator.AfterAsync();
        publish();
      }, reportMessages: progress =>
      {
        // The details area is opened only when there is at least one message to show.
        if (Calculator.Messages.Count > 0)
        {
          progress.ShowDetails();
        }

        // Drains the whole queue, so each message is reported once.
        while (Calculator.Messages.Count > 0)
        {
          progress.ReportProgress(new CalculationProgress(Calculator.Messages.Dequeue().Body));
        }
      });
    }

    private void PublishTuningGridSearch()
    {
      // Plot the objective function as a function of the binary interaction parameter.
      var plotModel = new PlotModel()
      {
        DefaultColors = new List<OxyColor>
        {
          OxyColor.FromArgb(0xFF, 0x37, 0x7E, 0xB8), OxyColor.FromArgb(0xFF, 0xE4, 0x1A, 0x1C),
          OxyColor.FromArgb(0xFF, 0x4D, 0xAF, 0x4A), OxyColor.FromArgb(0xFF, 0x98, 0x4E, 0xA3),
          OxyColor.FromArgb(0xFF, 0xFF, 0x7F, 0x00), OxyColor.FromArgb(0xFF, 0xFF, 0xD7, 0x00),
          OxyColor.FromArgb(0xFF, 0xA6, 0x56, 0x28), OxyColor.FromArgb(0xFF, 0xF7, 0x81, 0xBF),
          OxyColor.FromArgb(0xFF, 0x99, 0x99, 0x99),
        },
      };

      // Panning is disabled on both axes.
      var bipAxis = new LinearAxis
      {
        Position = AxisPosition.Bottom,
        Title = "BIP",
        TitleFontSize = 14,
        FontSize = 14,
        IsPanEnabled = false,
      };
      plotModel.Axes.Add(bipAxis);
      var errorAxis = new LinearAxis
      {
        Position = AxisPosition.Left,
        Title = Calculator.TuningCalculator.ObjectiveFunctionType.Acronym,
        TitleFontSize = 14,
        FontSize = 14,
        IsPanEnabled = false,
      };
      plotModel.Axes.Add(errorAxis);

      // The line and its markers both use the first default colour.
      var gridSearchSeries = new LineSeries
      {
        MarkerSize = 3,
        MarkerType = MarkerType.Circle,
        MarkerFill = plotModel.DefaultColors[0],
        StrokeThickness = 2,
        Color = plotModel.DefaultColors[0],
      };
      // Each grid point becomes one plot point, in table order, with the BIP on the x-axis and the
      // objective value on the y-axis.
      foreach (var bipError in Calculator.TuningCalculator.GridSearchBipErrorTable.Items)
      {
        gridSearchSeries.Points.Add(new DataPoint(bipError.Bip, bipError.Error));
      }
      plotModel.Series.Add(gridSearchSeries);
      plotViewTuningGridSearch.Model = plotModel;
      // Zoom needs the series to be attached to a displayed model so that DataMinimum and
      // DataMaximum are known; it fits the x-axis to the searched BIP range.
      bipAxis.Zoom(bipAxis.DataMinimum, bipAxis.DataMaximum);

      // Show the calculation output.
      gridTuningGridSearchOutput.Visibility = System.Windows.Visibility.Visible;
      gridTuningGridSearchOptimalBip.Visibility = System.Windows.Visibility.Visible;

      // Refine and publish the calculation output only if an optimal BIP was found.
      if (!double.IsNaN(Calculator.TuningCalculator.OptimalBip))
      {
        // A NaN optimum means the search found no minimum: Refine and Save BIP stay disabled, and
        // a message is queued instead.
        buttonTuningGridSearchRefine.IsEnabled = true;
        buttonTuningGridSearchSave.IsEnabled = UserDataAvailable;
      }
      else
      {
        Calculator.Messages.Enqueue(new TuningGridSearchNoMinimum());
      }
    }

    /// <summary>
    /// Runs the grid search with gridSearch true, so the old output is hidden before the new result
    /// is published.
    /// </summary>
    private void ButtonTuningGridSearchCalculate_Click(object sender, RoutedEventArgs e)
    {
      RunTuningCalculation("Tuning Grid Search", Calculator.TuningCalculator.RunGridSearch, PublishTuningGridSearch, true);
    }

    /// <summary>
    /// Narrows the search range to one grid spacing either side of the optimum. For example, an
    /// optimum of 0.05 with spacing 0.01 gives a new range of 0.04 to 0.06; the user then runs
    /// Calculate again.
    /// </summary>
    private void ButtonTuningGridSearchRefine_Click(object sender, RoutedEventArgs e)
    {
      double optimalBip = Calculator.TuningCalculator.OptimalBip;
      double bipSpacing = Calculator.TuningCalculator.GridSearchBipSpacing;
      Calculator.TuningCalculator.GridSearchBipMin = optimalBip - bipSpacing;
      Calculator.TuningCalculator.GridSearchBipMax = optimalBip + bipSpacing;

      // Hide the calculation output to await the next calculation.
      gridTuningGridSearchOutput.Visibility = System.Windows.Visibility.Hidden;
      buttonTuningGridSearchRefine.IsEnabled = false;
      buttonTuningGridSearchSave.IsEnabled = false;
    }

    private void ButtonTuningGridSearchSave_Click(object sender, RoutedEventArgs e)
    {
      // Save optimized BIPs to the active user data.
      var dialog = new BipSaveWindow(Calculator) { Owner = Window.GetWindow(this) };
      // Modal, so this view waits until the save dialog closes.
      dialog.ShowDialog();
    }

    /// <summary>
    /// Fills the info button's message from the data type currently held by the calculator.
    /// </summary>
    private void InfoButtonTuningDataType_Click(object sender, RoutedEventArgs e)
    {
      var button = sender as InfoButton;
      var type = Calculator.TuningCalculator.DataType;
      button.MessageBody = type.Description;
      button.MessageTitle = type.Name;
    }

    /// <summary>
    /// A new data type changes both which inputs apply and which equation image exists.
    /// </summary>
    private void ComboBoxTuningDataType_DropDownClosed(object sender, EventArgs e)
    {
      ToggleTuningInputsEnabled();
      ToggleTuningEquationImage();
    }

    /// <summary>
    /// Switching the SFE variable also swaps the calculate button and hides old results.
    /// </summary>
    private void ComboBoxSfeTuningVariable_DropDownClosed(object sender, EventArgs e)
    {
      ToggleSfeTuningVariable();
    }

    /// <summary>
    /// A VLE variable changes both the equation image and which composition columns are relevant.
    /// </summary>
    private void ComboBoxVleTuningVariable_DropDownClosed(object sender, EventArgs e)
    {
      ToggleTuningEquationImage();
      ToggleTuningVleColumns();
    }

    /// <summary>
    /// Only the equation image and the labels derived from the objective acronym depend on this
    /// choice.
    /// </summary>
    private void ComboBoxTuningObjectiveFunction_DropDownClosed(object sender, EventArgs e)
    {
      ToggleTuningEquationImage();
    }

    private void InfoButtonTuningObjectiveFunctionEquation_Click(object sender, RoutedEventArgs e)
    {
      (sender as InfoButton).MessageBody = Calculator.TuningCalculator.ObjectiveFunctionEquationDescription;
      (sender as InfoButton).MessageTitle = "ThermoFAST: Objective Function";
    }

    /// <summary>
    /// Checking and unchecking both re-run the same column logic, which reads VleShowBothComponents
    /// from the calculator.
    /// </summary>
    private void CheckBoxTuningVleShowBothComponents_Checked(object sender, RoutedEventArgs e)
    {
      ToggleTuningVleColumns();
    }

    private void CheckBoxTuningVleShowBothComponents_Unchecked(object sender, RoutedEventArgs e)
    {
      ToggleTuningVleColumns();
    }

    /// <summary>
    /// After the run, the calculated temperature and its residual columns are shown; the solubility
    /// columns stay as they were.
    /// </summary>
    private void ButtonTuningSfeCalculateTemperature_Click(object sender, RoutedEventArgs e)
    {
      RunTuningCalculation("Tuning Solid Formation Temperature", Calculator.TuningCalculator.SfeDataTable.CalculateTemperature, () =>
      {
        colTuningSfeCalculatedTemperature.Visibility = System.Windows.Visibility.Visible;
        colTuningSfeTemperatureResidual.Visibility = System.Windows.Visibility.Visible;
      });
    }

    /// <summary>
    /// After the run, the calculated solubility and its residual columns are shown.
    /// </summary>
    private void ButtonTuningSfeCalculateSolubility_Click(object sender, RoutedEventArgs e)
    {
      RunTuningCalculation("Tuning Solubility", Calculator.TuningCalculator.SfeDataTable.CalculateSolubility, () =>
      {
        colTuningSfeCalculatedSolubility.Visibility = System.Windows.Visibility.Visible;
        colTuningSfeSolubilityResidual.Visibility = System.Windows.Visibility.Visible;
      });
    }

    /// <summary>
    /// Empty cells are NaN; every row that has a temperature but no pressure gets atmospheric
    /// pressure in the user's pressure unit, and rows without a temperature are left alone.
    /// </summary>
    private void ButtonTuningSfeMissingPressureValues_Click(object sender, RoutedEventArgs e)
    {
      foreach (TuningData data in Calculator.TuningCalculator.SfeDataTable.Items)
      {
        if (!double.IsNaN(data.Temperature) && double.IsNaN(data.Pressure))
        {
          data.Pressure = Quantity.AtmosphericPressure.ConvertTo(Calculator.UserUnits.PressureUnit);
        }
      }
    }

    /// <summary>
    /// Fills each row's liquid and vapour fractions from a flash at its pressure, temperature and
    /// overall composition; the grid shows the rows the run updated.
    /// </summary>
    private void ButtonTuningVleCalculateComposition_Click(object sender, RoutedEventArgs e)
    {
      RunTuningCalculation("Tuning Phase Compositions", Calculator.TuningCalculator.VleDataTable.CalculateCompositions, () => { });
    }

    /// <summary>
    /// For rows that have a temperature but neither overall fraction, overall fraction 1 is set to
    /// the mean of the liquid and vapour fractions; for example, 0.2 and 0.8 give 0.5. If either of
    /// those is empty (NaN), the result is NaN as well.
    /// </summary>
    private void ButtonTuningVleMissingCompositions_Click(object sender, RoutedEventArgs e)
    {
      foreach (TuningData data in Calculator.TuningCalculator.VleDataTable.Items)
      {
        if (!double.IsNaN(data.Temperature) && double.IsNaN(data.OverallComposition1) && double.IsNaN(data.OverallComposition2))
        {
          data.OverallComposition1 = 0.5 * (data.LiquidComposition1 + data.VapourComposition1);
        }
      }
    }

    /// <summary>
    /// Selecting the placeholder again while already on it does nothing. Switching to the
    /// placeholder empties the table, and choosing a named dataset loads its file and then shows
    /// any load messages.
    /// </summary>
    private void ComboBoxTuningSfeDataset_DropDownClosed(object sender, EventArgs e)
    {
      var dataset = comboBoxTuningSfeDataset.SelectedItem as string;
      // A list closed without any selection changes nothing.
      if (dataset == null) return;
      if (dataset.Equals(unsavedTuningDataset))
      {
        if (tuningSfeDataset.Equals(dataset))
        {
          // Nothing to update
          return;
        }

        Calculator.TuningCalculator.SfeDataTable.Clear();
      }
      else
      {
        string path = Path.Combine(Calculator.TuningSfeDatasetSubdirectory, dataset + ".txt");
        Calculator.TuningCalculator.SfeDataTable.Load(path);
        Misc.ProcessMessages(Calculator.Messages);
      }
      tuningSfeDataset = dataset;
      RefreshTuningSfeDatasets();
    }

    /// <summary>
    /// Saves to the current dataset, or falls back to Save As for the placeholder, then refreshes
    /// the list.
    /// </summary>
    private void ButtonTuningSfeDatasetSave_Click(object sender, RoutedEventArgs e)
    {
      if (TuningSfeDatasetSave(tuningSfeDataset))
      {
        RefreshTuningSfeDatasets();
      }
    }

    private void ButtonTuningSfeDatasetSaveAs_Click(object sender, RoutedEventArgs e)
    {
      if (TuningSfeDatasetSaveAs())
      {
        RefreshTuningSfeDatasets();
      }
    }

    /// <summary>
    /// The file is deleted only after confirmation; the view then returns to the placeholder and
    /// empties the table. A file missing on disk produces a message instead.
    /// </summary>
    private void ButtonTuningSfeDatasetDelete_Click(object sender, RoutedEventArgs e)
    {
      if (!tuningSfeDataset.Equals(unsavedTuningDataset))
      {
        string path = Path.Combine(Calculator.TuningSfeDatasetSubdirectory, tuningSfeDataset + ".txt");
        if (File.Exists(path))
        {
          if (Misc.ProcessMessage(new DeleteSavedFile()) == MessageBoxResult.Yes)
          {
            File.Delete(path);
            tuningSfeDataset = unsavedTuningDataset;
            RefreshTuningSfeDatasets();
            Calculator.TuningCalculator.SfeDataTable.Clear();
          }
        }
        else
        {
          Misc.ProcessMessage(new FileNotFound(path));
        }
      }
    }

    /// <summary>
    /// VLE counterpart of the SFE dataset selection: selecting the current placeholder does
    /// nothing, the placeholder empties the table, and a named dataset is loaded.
    /// </summary>
    private void ComboBoxTuningVleDataset_DropDownClosed(object sender, EventArgs e)
    {
      var dataset = comboBoxTuningVleDataset.SelectedItem as string;
      // A list closed without any selection changes nothing.
      if (dataset == null) return;
      if (dataset.Equals(unsavedTuningDataset))
      {
        if (tuningVleDataset.Equals(dataset))
        {
          // Nothing to update
          return;
        }

        Calculator.TuningCalculator.VleDataTable.Clear();
      }
      else
      {
        string path = Path.Combine(Calculator.TuningVleDatasetSubdirectory, dataset + ".txt");
        Calculator.TuningCalculator.VleDataTable.Load(path);
        Misc.ProcessMessages(Calculator.Messages);
      }
      tuningVleDataset = dataset;
      RefreshTuningVleDatasets();
    }

    /// <summary>
    /// Saves the VLE table to the current dataset, or goes through Save As for the placeholder.
    /// </summary>
    private void ButtonTuningVleDatasetSave_Click(object sender, RoutedEventArgs e)
    {
      if (TuningVleDatasetSave(tuningVleDataset))
      {
        RefreshTuningVleDatasets();
      }
    }

    private void ButtonTuningVleDatasetSaveAs_Click(object sender, RoutedEventArgs e)
    {
      if (TuningVleDatasetSaveAs())
      {
        RefreshTuningVleDatasets();
      }
    }

    /// <summary>
    /// Deletes the current VLE dataset file after confirmation and returns to the placeholder with
    /// an empty table.
    /// </summary>
    private void ButtonTuningVleDatasetDelete_Click(object sender, RoutedEventArgs e)
    {
      if (!tuningVleDataset.Equals(unsavedTuningDataset))
      {
        string path = Path.Combine(Calculator.TuningVleDatasetSubdirectory, tuningVleDataset + ".txt");
        if (File.Exists(path))
        {
          if (Misc.ProcessMessage(new DeleteSavedFile()) == MessageBoxResult.Yes)
          {
            File.Delete(path);
            tuningVleDataset = unsavedTuningDataset;
            RefreshTuningVleDatasets();
            Calculator.TuningCalculator.VleDataTable.Clear();
          }
        }
        else
        {
          Misc.ProcessMessage(new FileNotFound(path));
        }
      }
    }

    /// <summary>
    /// Blank rows are removed first so the literature rows follow the existing data directly; fresh
    /// blank rows are then appended, and the Source column is shown for the rows that came from
    /// literature.
    /// </summary>
    private void ButtonTuningSfeAddLiteratureData_Click(object sender, RoutedEventArgs e)
    {
      if (Calculator.TuningCalculator.SfeLiteratureDataAvailable)
      {
        Calculator.TuningCalculator.SfeDataTable.ClearEmpty();
        Calculator.TuningCalculator.AddSfeLiteratureData();
        Calculator.TuningCalculator.SfeDataTable.Add(defaultTuningDataRowCount);
        colTuningSfeSource.Visibility = Visibility.Visible;
      }
      else
      {
        // Without literature data, the calculator's queued messages are shown instead.
        Misc.ProcessMessages(Calculator.Messages);
      }
    }

    /// <summary>
    /// The hyperlink's NavigateUri holds a source id. If the row's own source has no citation, the
    /// calculator is asked for one by that id, and the row's JessId is kept in the rebuilt source.
    /// </summary>
    private void HyperlinkTuningSfeSource_Click(object sender, RoutedEventArgs e)
    {
      var hyperlink = (System.Windows.Documents.Hyperlink)e.OriginalSource;
      string sourceId = hyperlink.NavigateUri.OriginalString;
      ModelSource source = (hyperlink.DataContext as TuningData)?.SourceInfo;

      if (source?.HasCitation != true)
      {
        string citation = Calculator.TuningCalculator.DataSourceReference(sourceId);
        if (!string.IsNullOrWhiteSpace(citation))
        {
          source = new ModelSource(sourceId, citation, null, source?.JessId);
        }
      }

      // The citation window opens only when a citation exists; otherwise the click has no visible
      // effect.
      if (source?.HasCitation == true)
      {
        var window = new SourceCitationWindow(source) { Owner = Window.GetWindow(this) };
        window.ShowDialog();
      }
      // The click is marked handled so it is not routed further, and the row selection the click
      // caused is cleared.
      e.Handled = true;
      dataGridTuningSfe.UnselectAll();
    }
  }
}
