/*
 * Code-behind for a window that lets the user build, calculate, save and reuse hydrocarbon
 * pseudocomponent sets and push them into the mixture held by the shared TFCalculator. One
 * PseudocomponentViewModel instance is shared as DataContext by the standard and extended grids,
 * so both show the same rows. The controller's PseudocomponentsCalculator holds parallel
 * per-component arrays, and rows move between them in both directions: UpdateBindableCollection
 * copies calculator to grid and UpdatePseudocomponentCalculator copies grid to calculator. Saved
 * sets are .txt files in TFCalculator.PseudocomponentSetsDirectory, listed in the combo box after
 * a default entry that has no file behind it. On close, unsaved edits can be saved and the
 * components added to the user mixture.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.Win32;
using ThermoFAST.Message;
using ThermoFAST.Pseudocomponents;
using ThermoFAST.PureFluid;
using ThermoFAST.Utility;
using ThermoFAST.WpfControls;
using Clipboard = System.Windows.Clipboard;
using Component = ThermoFAST.PureFluid.Component;
using ComboBox = System.Windows.Controls.ComboBox;
using MouseWheelEventArgs = System.Windows.Input.MouseWheelEventArgs;
using MyCheckBox = ThermoFAST.WpfControls.MyCheckBox;
using MyComboBox = ThermoFAST.WpfControls.MyComboBox;
using RoutedEventArgs = System.Windows.RoutedEventArgs;
using TextBox = System.Windows.Controls.TextBox;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    ///     Interaction logic for PseudocomponentView.xaml
    /// </summary>
    public partial class PseudocomponentViewWindow : Window
    {
        /// <summary>
        /// Shared calculator state: pseudocomponent arrays, component sets, the user mixture,
        /// component lists and the message queue.
        /// </summary>
        private readonly TFCalculator controller;
        /// <summary>
        /// Taken from Application.Current.MainWindow; the constructor reads its automatic-model
        /// checkbox, so it expects that window to be a MainWindow.
        /// </summary>
        private readonly MainWindow mainWindow;

        /// <summary>
        /// Items for the set combo box, rebuilt on every refresh: the default entry first, then one
        /// name per .txt file in the sets directory.
        /// </summary>
        private readonly List<string> customPseudocomponentSets = new List<string>();
        /// <summary>
        /// Sentinel name for an unsaved working set; it never maps to a file, so Save and Delete
        /// are disabled while it is selected.
        /// </summary>
        private readonly string defaultCustomPseudocomponentSet = "Custom Pseudocomponent Set";
        /// <summary>
        /// Name of the set currently selected; it is still null until the first
        /// RefreshPseudocomponentSets call.
        /// </summary>
        private string customPseudocomponentSet;
        /// <summary>
        /// Kept so a second click does not open another batch window while one is still loaded.
        /// </summary>
        private PseudocomponentGenerateBatch pseudocomponentGenerateBatch;
        private PINAToDefinedComponentsWindow pinaToDefinedComponentsWindow;

        /// <summary>
        /// Starts on the controller's active set when that set is a PseudocomponentSet, otherwise
        /// on the default entry, and then builds the grid rows from whatever the calculator holds.
        /// </summary>
        public PseudocomponentViewWindow(TFCalculator controller)
        {
            this.controller = controller;
            mainWindow = Application.Current.MainWindow as MainWindow;
            InitializeComponent();

            // Fills in the info texts before any set is loaded.
            PopulateInfoButtons();

            var pseudocomponentSet = controller.ComponentSet is PseudocomponentSet
                ? controller.ComponentSet.Name
                : defaultCustomPseudocomponentSet;

            // customPseudocomponentSet is still null here, so the load guard never returns early
            // and the calculator is always cleared first.
            PseudocomponentSetLoad(pseudocomponentSet);

            colPseudocomponentType.ItemsSource = PseudocomponentType.ItemNames;
            colSolidFormationName.ItemsSource = SolidFormationType.ItemNames;

            // The solid formation column is only editable when the main window's automatic model
            // selection is switched off.
            if (mainWindow.checkBoxAutomaticModelSelection.IsChecked == false)
            {
                colSolidFormationName.IsReadOnly = false;
            }

            // Both branches give the grids a fresh shared view model; only when the calculator
            // already has components are rows added and the output marked valid, which lets Copy
            // Data work without running Calculate first.
            if (controller.PseudocomponentsCalculator.NumberPseudocomponents == 0)
            {
                dataGridPseudocomponents.DataContext = new PseudocomponentViewModel();
                dataGridPseudocomponentsExtended.DataContext = dataGridPseudocomponents.DataContext;
            }
            else
            {
                dataGridPseudocomponents.DataContext = new PseudocomponentViewModel();
                dataGridPseudocomponentsExtended.DataContext = dataGridPseudocomponents.DataContext;
                UpdateBindableCollection("Add", dataGridPseudocomponents);
                controller.PseudocomponentsCalculator.OutputValid = true;
            }
        }

        public bool UnsavedEdits { get; set; }

        /// <summary>
        /// Row count of the shared view model, which is the same collection in both grids.
        /// </summary>
        internal int PseudocomponentRowCount 
            => (dataGridPseudocomponents.DataContext as PseudocomponentViewModel).Pseudocomponent.Count;

        /// <summary>
        /// Rescans the sets directory, selects selectedItem and enables Save and Delete only for
        /// file-backed sets. If the directory is missing, the list holds just the default entry.
        /// </summary>
        public void RefreshPseudocomponentSets(string selectedItem)
        {
            customPseudocomponentSets.Clear();
            customPseudocomponentSets.Add(defaultCustomPseudocomponentSet);

            if (Directory.Exists(TFCalculator.PseudocomponentSetsDirectory))
            {
                foreach (var filePath in Directory.GetFiles(TFCalculator.PseudocomponentSetsDirectory, "*.txt"))
                {
                    // The file name without .txt is the set name; PseudocomponentSetSave and the
                    // load and delete paths rebuild the path as directory + name + ".txt".
                    customPseudocomponentSets.Add(Path.GetFileNameWithoutExtension(filePath));
                }
            }

            customPseudocomponentSet = selectedItem;
            comboBoxPseudocomponentSet.ItemsSource = customPseudocomponentSets;
            comboBoxPseudocomponentSet.SelectedItem = customPseudocomponentSet;

            if (customPseudocomponentSet == defaultCustomPseudocomponentSet)
            {
                buttonPseudocomponentSetSave.IsEnabled = false;
                buttonPseudocomponentSetDelete.IsEnabled = false;
            }
            else
            {
                buttonPseudocomponentSetSave.IsEnabled = true;
                buttonPseudocomponentSetDelete.IsEnabled = true;
            }
        }

        /// <summary>
        /// "Update" overwrites existing rows in place by index, which keeps the row objects, their
        /// IDs and their input flags; "Add" appends one new row per calculator component, so
        /// callers give the grid a fresh view model first or rows would be duplicated. Any other
        /// mode string does nothing.
        /// </summary>
        public void UpdateBindableCollection(string mode, DataGrid grid)
        {
            var mc = grid.DataContext as PseudocomponentViewModel;
            // In Update mode the grid must already have at least NumberPseudocomponents rows,
            // because rows are indexed directly.
            for (var i = 0; i < controller.PseudocomponentsCalculator.NumberPseudocomponents; i++)
            {
                if (mc != null & mode == "Update")
                {
                    mc.Pseudocomponent[i].MoleFraction = controller.PseudocomponentsCalculator.MoleFraction[i];
                    mc.Pseudocomponent[i].MolarMass = controller.PseudocomponentsCalculator.MolarMass[i];
                    mc.Pseudocomponent[i].SpecificGravity = controller.PseudocomponentsCalculator.SpecificGravity[i];
                    mc.Pseudocomponent[i].ComponentName = controller.PseudocomponentsCalculator.ComponentNames[i];
                    mc.Pseudocomponent[i].ComponentType = controller.PseudocomponentsCalculator.ComponentType[i];
                    mc.Pseudocomponent[i].CarbonNumber = controller.PseudocomponentsCalculator.CarbonNumber[i];
                    mc.Pseudocomponent[i].TCrit = controller.PseudocomponentsCalculator.CriticalTemperature[i];
                    mc.Pseudocomponent[i].PCrit = controller.PseudocomponentsCalculator.CriticalPressure[i];
                    mc.Pseudocomponent[i].Omega = controller.PseudocomponentsCalculator.AcentricFactor[i];
                    mc.Pseudocomponent[i].TBoil = controller.PseudocomponentsCalculator.BoilingPoint[i];
                    mc.Pseudocomponent[i].DCrit = controller.PseudocomponentsCalculator.CriticalDensity[i];
                    mc.Pseudocomponent[i].TMelt = controller.PseudocomponentsCalculator.MeltingPoint[i];
                    mc.Pseudocomponent[i].HFus = controller.PseudocomponentsCalculator.EnthalpyOfFusion[i];
                    mc.Pseudocomponent[i].SolidFormationName = controller.PseudocomponentsCalculator.SolidFormationName[i];
                    mc.Pseudocomponent[i].CPFus = controller.PseudocomponentsCalculator.CpOfFusion[i];
                    mc.Pseudocomponent[i].VFus = controller.PseudocomponentsCalculator.VolumeOfFusion[i];
                    mc.Pseudocomponent[i].ParaffinMoleFraction = controller.PseudocomponentsCalculator.ParaffinMoleFraction[i];
                    mc.Pseudocomponent[i].IsoParaffinMoleFraction = controller.PseudocomponentsCalculator.IsoParaffinMoleFraction[i];
                    mc.Pseudocomponent[i].NaphtheneMoleFraction = controller.PseudocomponentsCalculator.NaphtheneMoleFraction[i];
                    mc.Pseudocomponent[i].AromaticMoleFraction = controller.PseudocomponentsCalculator.AromaticMoleFraction[i];
                }
                else if (mode == "Add")
                {
                    mc.Pseudocomponent.Add(new PseudocomponentModel
                    {
                        MoleFraction = controller.PseudocomponentsCalculator.MoleFraction[i],
                        MolarMass = controller.PseudocomponentsCalculator.MolarMass[i],
                        SpecificGravity= controller.PseudocomponentsCalculator.SpecificGravity[i],
                        ComponentName = controller.PseudocomponentsCalculator.ComponentNames[i],
                        ComponentType = controller.PseudocomponentsCalculator.ComponentType[i],
                        CarbonNumber = controller.PseudocomponentsCalculator.CarbonNumber[i],
                        TCrit = controller.PseudocomponentsCalculator.CriticalTemperature[i],
                        PCrit = controller.PseudocomponentsCalculator.CriticalPressure[i],
                        Omega = controller.PseudocomponentsCalculator.AcentricFactor[i],
                        DCrit = controller.PseudocomponentsCalculator.CriticalDensity[i],
                        TBoil = controller.PseudocomponentsCalculator.BoilingPoint[i],
                        TMelt = controller.PseudocomponentsCalculator.MeltingPoint[i],
                        HFus = controller.PseudocomponentsCalculator.EnthalpyOfFusion[i],
                        SolidFormationName = controller.PseudocomponentsCalculator.SolidFormationName[i],
                        CPFus = controller.PseudocomponentsCalculator.CpOfFusion[i],
                        VFus = controller.PseudocomponentsCalculator.VolumeOfFusion[i],
                        ParaffinMoleFraction = controller.PseudocomponentsCalculator.ParaffinMoleFraction[i],
                        IsoParaffinMoleFraction = controller.PseudocomponentsCalculator.IsoParaffinMoleFraction[i],
                        NaphtheneMoleFraction = controller.PseudocomponentsCalculator.NaphtheneMoleFraction[i],
                        AromaticMoleFraction = controller.PseudocomponentsCalculator.AromaticMoleFraction[i],
                    });
                }
            }
        }

        /// <summary>
        /// Copies every grid row into the calculator arrays at the same index and then sets
        /// NumberPseudocomponents to the row count. Save, delete and conversion call it first so
        /// they work on what the user sees rather than on the last calculated state.
        /// </summary>
        public void UpdatePseudocomponentCalculator()
        {
            var mc = dataGridPseudocomponents.DataContext as PseudocomponentViewModel;
            for (var i = 0; i < mc.Pseudocomponent.Count; i++)
            {
                var row = mc.Pseudocomponent[i];

                controller.PseudocomponentsCalculator.MoleFraction[i] = row.MoleFraction;
                controller.PseudocomponentsCalculator.MolarMass[i] = row.MolarMass;
                controller.PseudocomponentsCalculator.ComponentNames[i] = row.ComponentName;
                controller.PseudocomponentsCalculator.ComponentType[i] = row.ComponentType;
                controller.PseudocomponentsCalculator.SpecificGravity[i] = row.SpecificGravity;
                controller.PseudocomponentsCalculator.CarbonNumber[i] = row.CarbonNumber;
                controller.PseudocomponentsCalculator.CriticalTemperature[i] = row.TCrit;
                controller.PseudocomponentsCalculator.CriticalPressure[i] = row.PCrit;
                controller.PseudocomponentsCalculator.AcentricFactor[i] = row.Omega;
                controller.PseudocomponentsCalculator.CriticalDensity[i] = row.DCrit;
                controller.PseudocomponentsCalculator.BoilingPoint[i] = row.TBoil;
                controller.PseudocomponentsCalculator.MeltingPoint[i] = row.TMelt;
                controller.PseudocomponentsCalculator.EnthalpyOfFusion[i] = row.HFus;
                controller.PseudocomponentsCalculator.SolidFormationName[i] = row.SolidFormationName;
                controller.PseudocomponentsCalculator.CpOfFusion[i] = row.CPFus;
                controller.PseudocomponentsCalculator.VolumeOfFusion[i] = row.VFus;
                controller.PseudocomponentsCalculator.ParaffinMoleFraction[i] = row.ParaffinMoleFraction;
                controller.PseudocomponentsCalculator.IsoParaffinMoleFraction[i] = row.IsoParaffinMoleFraction;
                controller.PseudocomponentsCalculator.NaphtheneMoleFraction[i] = row.NaphtheneMoleFraction;
                controller.PseudocomponentsCalculator.AromaticMoleFraction[i] = row.AromaticMoleFraction;

                // OutputValid is set only when at least one row exists; with zero rows the loop
                // never runs and the flag keeps its previous value.
                controller.PseudocomponentsCalculator.OutputValid = true;
            }
            controller.PseudocomponentsCalculator.NumberPseudocomponents = mc.Pseudocomponent.Count;
        }

        /// <summary>
        /// Returns true when another row (different ID) already has this exact name; the comparison
        /// is case-sensitive, and a null or empty name is never reported as a duplicate. The row's
        /// own ID is skipped so re-committing an unchanged name is not a clash.
        /// </summary>
        private bool IsComponentNameAlreadyPresent(string componentName, int id)
        {
            if (componentName != null && componentName.Length > 0)
            {
                var mc = dataGridPseudocomponents.DataContext as PseudocomponentViewModel;

                foreach (var pseudocomponent in mc.Pseudocomponent)
                {
                    if (pseudocomponent.ID != id && pseudocomponent.ComponentName == componentName)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Sets the titles and bodies of the three info buttons; the set text ends with the actual
        /// sets directory so the user sees the location in use.
        /// </summary>
        private void PopulateInfoButtons()
        {
            infoButtonPseudocomponents.MessageTitle = "Adding Pseudocomponents";
            infoButtonPseudocomponents.MessageBody =
                "Pseudocomponents can be added via the following methods:"
                + " \n\n1. Manually adding components and entering one of the following input parameter sets (for default estimation methods):"
                + "\n  a. Molar Mass "
                + "\n  b. Carbon Number "
                + "\n  c. Molar Mass AND Specific Gravity "
                + "\nEach pseudocomponent must be given an appropriate name "
                + "\n2. Using the Generate Batch button to generate a number of pseudocomponents over a specified range of carbon numbers or molar masses."
                + "\n\nThe remainder of the properties will be calculated by pressing the \"Calculate\" button; with batch generation, the properties are automatically calculated when the component batch is generated."
                + "\n\nThese properties can be edited before they are saved to the fluid mixture."
                + "\n\nPlease refer to the UserManual for further information on the different types of pseudocomponents and their associated correlations.";

            infoButtonPseudocomponentSet.MessageTitle = "What does this mean?";
            infoButtonPseudocomponentSet.MessageBody =
                "User can save custom sets of pseudocomponents, which can then be accessed via the \"Component Set\" dropdown menu in the FLUID tab."
                + Environment.NewLine + Environment.NewLine +
                "By default ThermoFAST saves pseudocomponents to a sub-folder in the same location as the ThermoFAST executable:"
                + Environment.NewLine + Environment.NewLine + TFCalculator.PseudocomponentSetsDirectory;

            infoButtonConvertToDefined.MessageTitle = "What does this mean?";
            infoButtonConvertToDefined.MessageBody =
                "User can convert existing pseudocomponents with a single carbon number between 6 and 14 to defined representative components using the PINA composition and the overall fluid amount of the pseudocomponent"
                + Environment.NewLine + Environment.NewLine +
                "PINA compositions can be entered manually, or determined from one of the following component types:"
                + "\n   1. PINA-API " + "\n   2. PINA-Equal "
                + "\n   3. Lean Gas (Telvalia) " + "\n   4. Rich Gas (Telvalia) " + "\n   5. Average Gas (Telvalia)"
                + Environment.NewLine + Environment.NewLine +
                "This is the recommended approach to determine the freeze-out temperature of heavy hydrocarbons in natural gas mixtures. See Telvalia (2002a,2022b) or the ThermoFAST User Manual for further information.";
        }

        /// <summary>
        /// Appends a blank row whose only non-zero defaults are type "Normal" and solid formation
        /// "Won (1986)"; the name starts empty, so the cell edit check asks for a name.
        /// </summary>
        private void AddEmptyPseudocomponent()
        {
            var mc = dataGridPseudocomponents.DataContext as PseudocomponentViewModel;

            mc.Pseudocomponent.Add(new PseudocomponentModel
            {
                MolarMass = 0,
                SpecificGravity = 0,
                CarbonNumber = 0,
                ComponentType = "Normal",
                ComponentName = "",
                TCrit = 0,
                PCrit = 0,
                Omega = 0,
                DCrit = 0,
                TBoil = 0,
                TMelt = 0,
                HFus = 0,
                SolidFormationName = "Won (1986)",
                CPFus = 0,
                VFus = 0,
                ParaffinMoleFraction = 0,
                IsoParaffinMoleFraction = 0,
                NaphtheneMoleFraction = 0,
                AromaticMoleFraction = 0,
            });
        }

        /// <summary>
        /// Commits any pending cell edit and then its row in both grids, so a value still being
        /// typed reaches the bound model before it is read. Returns false as soon as one commit
        /// fails, for example when the name check cancels the edit, and callers then stop.
        /// </summary>
        private bool CommitPseudocomponentEdits()
        {
            foreach (var grid in new[] { dataGridPseudocomponents, dataGridPseudocomponentsExtended })
            {
                if (!grid.CommitEdit(DataGridEditingUnit.Cell, true) ||
                    !grid.CommitEdit(DataGridEditingUnit.Row, true))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// With a real set name, this overwrites that set's file. With null (Save As) or the
        /// default name, it first asks for a file name and requires the file to be placed directly
        /// in the sets directory.
        /// </summary>
        private void PseudocomponentSetSave(string pseudocomponentSetName = null)
        {
            if (!CommitPseudocomponentEdits())
            {
                return;
            }

            if (pseudocomponentSetName == null || pseudocomponentSetName == defaultCustomPseudocomponentSet)
            {
                // Tracks whether this call created the directory, so a cancelled or rejected save
                // removes it again and leaves nothing behind.
                var directoryCreated = false;
                if (!Directory.Exists(TFCalculator.PseudocomponentSetsDirectory))
                {
                    Directory.CreateDirectory(TFCalculator.PseudocomponentSetsDirectory);
                    directoryCreated = true;
                }

                // Picks the first free default name: if "New Pseudocomponent Set" and "New
                // Pseudocomponent Set (1)" both exist, saveCount reaches 2 and the dialog proposes
                // "New Pseudocomponent Set (2)".
                var saveCount = 0;
                var fileCount = "New Pseudocomponent Set";
                while (File.Exists(Path.Combine(TFCalculator.PseudocomponentSetsDirectory, fileCount + ".txt")))
                {
                    saveCount++;
                    fileCount = string.Format("New Pseudocomponent Set ({0})", saveCount);
                }

                var dialog = new SaveFileDialog
                {
                    InitialDirectory = TFCalculator.PseudocomponentSetsDirectory,
                    FileName = fileCount,
                    DefaultExt = ".txt",
                    Filter = "Text documents (.txt)|*.txt"
                };

                if (dialog.ShowDialog() == true)
                {
                    // The directory comparison ignores case; a file picked in any other folder is
                    // refused, because sets are only ever listed and loaded from the sets
                    // directory.
                    if (!string.Equals(Path.GetDirectoryName(Path.GetFullPath(dialog.FileName)),
                            TFCalculator.PseudocomponentSetsDirectory, StringComparison.OrdinalIgnoreCase))
                    {
                        System.Windows.MessageBox.Show(
                            "The file must be saved in:\n" + TFCalculator.PseudocomponentSetsDirectory,
                            "Invalid location", System.Windows.MessageBoxButton.OK,
                            System.Windows.MessageBoxImage.Exclamation);
                        if (directoryCreated)
                        {
                            Directory.Delete(TFCalculator.PseudocomponentSetsDirectory);
                        }

                        return;
                    }

                    pseudocomponentSetName = Path.GetFileNameWithoutExtension(dialog.FileName);
                }
                else
                {
                    if (directoryCreated)
                    {
                        Directory.Delete(TFCalculator.PseudocomponentSetsDirectory);
                    }

                    return;
                }
            }

            // Grid edits are pushed into the calculator before the set is built from it, so the
            // file holds what is on screen.
            UpdatePseudocomponentCalculator();

            var ps = controller.PseudocomponentsCalculator.GetPseudocomponentSet();

            var path = Path.Combine(TFCalculator.PseudocomponentSetsDirectory, pseudocomponentSetName + ".txt");

            ps.Save(path);

            // Save clears the unsaved flag, so closing afterwards does not prompt again.
            UnsavedEdits = false;

            // The main window's list is refreshed before this window's, and both select the new
            // name so the saved set appears straight away.
            mainWindow.RefreshPseudocomponentSets(pseudocomponentSetName);
            RefreshPseudocomponentSets(pseudocomponentSetName);
        }

        /// <summary>
        /// Clears the grid and calculator and, for a file-backed name, loads that file and rebuilds
        /// the rows. Re-selecting the current set is a no-op, which keeps unsaved edits from being
        /// wiped.
        /// </summary>
        private void PseudocomponentSetLoad(string pseudocomponentSet)
        {
            if (pseudocomponentSet == customPseudocomponentSet)
            {
                return;
            }

            Clear();
            if (pseudocomponentSet != defaultCustomPseudocomponentSet)
            {
                var path = Path.Combine(TFCalculator.PseudocomponentSetsDirectory, pseudocomponentSet + ".txt");
                controller.PseudocomponentsCalculator.Load(path);
                UpdateBindableCollection("Add", dataGridPseudocomponents);
                dataGridPseudocomponents.Items.Refresh();
                dataGridPseudocomponentsExtended.Items.Refresh();
            }

            RefreshPseudocomponentSets(pseudocomponentSet);
        }

        /// <summary>
        /// Empties the calculator and gives both grids one new shared view model, then refreshes
        /// them.
        /// </summary>
        private void Clear()
        {
            controller.PseudocomponentsCalculator.Clear();

            dataGridPseudocomponents.DataContext = new PseudocomponentViewModel();
            dataGridPseudocomponentsExtended.DataContext = dataGridPseudocomponents.DataContext;

            dataGridPseudocomponents.Items.Refresh();
            dataGridPseudocomponentsExtended.Items.Refresh();
        }

        /// <summary>
        /// Runs the property estimation for the rows on screen and shows any messages that were
        /// queued along the way.
        /// </summary>
        private void ButtonCalculate_OnClick(object sender, RoutedEventArgs e)
        {
            if (!CommitPseudocomponentEdits())
            {
                return;
            }

            var mc = dataGridPseudocomponents.DataContext as PseudocomponentViewModel;

            // The input arrays hold 50 slots; rows are copied by index, so more than 50 rows are
            // refused, and unused slots stay null or zero.
            if (mc.Pseudocomponent.Count > 50)
            {
                Misc.ProcessMessage(new TooManyComponents());
                return;
            }
            var names = new string[50];
            var types = new string[50];
            var solidFormationName = new string[50];
            var moleFractions = new double[50];
            var massesOrNumbers = new double[50];
            var sgOrArray = new double[50];
            var carbonNumber = new double[50];

            for (var i = 0; i < mc.Pseudocomponent.Count; i++)
            {
                var pc = mc.Pseudocomponent[i];
                moleFractions[i] = pc.MoleFraction;
                massesOrNumbers[i] = pc.MolarMass;
                sgOrArray[i] = pc.SpecificGravity;
                names[i] = pc.ComponentName;
                types[i] = pc.ComponentType;
                carbonNumber[i] = pc.CarbonNumber;
                // A null solid formation name leaves that slot at its default null.
                if (pc.SolidFormationName != null)
                {
                    solidFormationName[i] = pc.SolidFormationName;
                }
            }

            // The row count is passed separately, so the calculator only reads the first Count
            // entries of each array.
            controller.PseudocomponentsCalculator.RetrieveInputProperties(mc.Pseudocomponent.Count, names, moleFractions,
                massesOrNumbers, sgOrArray, carbonNumber, types, solidFormationName);

            if (controller.PseudocomponentsCalculator.NumberPseudocomponents != 0 &&
                controller.PseudocomponentsCalculator.IsValid())
            {
                // The estimation type is chosen from the inputs before Run, and then the results
                // are written back in place, which keeps row identity and input flags.
                controller.PseudocomponentsCalculator.DesignateEstimationType();
                controller.PseudocomponentsCalculator.Run();
                UpdateBindableCollection("Update", dataGridPseudocomponents);
            }
            else
            {
                controller.Messages.Enqueue(new PseudocomponentError());
            }

            // Drains the whole queue, so messages raised during Run are shown along with the error
            // from the else branch.
            while (controller.Messages.Count > 0)
            {
                Misc.ProcessMessage(controller.Messages.Dequeue());
            }
        }


        private void ButtonCloseWindow_OnClick(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// When unsaved edits and components exist, the user chooses: Yes saves under the current
        /// name (the default name falls through to the Save As dialog), Cancel keeps the window
        /// open, No closes without saving.
        /// </summary>
        private void PseudocomponentViewWindow_OnClosing(object sender, CancelEventArgs e)
        {
            if (UnsavedEdits && controller.PseudocomponentsCalculator.NumberPseudocomponents > 0)
            {
                var answer = Misc.ProcessMessage(new SaveChanges());
                if (answer == MessageBoxResult.Yes)
                {
                    PseudocomponentSetSave(customPseudocomponentSet);
                }
                else if (answer == MessageBoxResult.Cancel)
                {
                    e.Cancel = true;
                    return;
                }
            }

            // Each component is looked up by name in the component set named after the current
            // set, so this relies on that set being present in ComponentSets.
            if (checkBoxAddComponentsToMixture.IsChecked == true &&
                controller.PseudocomponentsCalculator.NumberPseudocomponents > 0)
            {
                for (var i = 0; i < controller.PseudocomponentsCalculator.NumberPseudocomponents; i++)
                {
                    var component = controller.ComponentSets.FromName(customPseudocomponentSet)
                        .FromName(controller.PseudocomponentsCalculator.ComponentNames[i]);
                    // Every component is moved from the available list to the selected list, and
                    // CompleteAdding is called once after the last one.
                    controller.UserMixture.AddComponent(component, controller.PseudocomponentsCalculator.MoleFraction[i],
                        true);
                    controller.SelectedComponents.Items.Add(component);
                    controller.AvailableComponents.Items.Remove(component);
                }

                controller.UserMixture.CompleteAdding();
            }
        }

        /// <summary>
        /// Same reset as Clear, but UnsavedEdits is left unchanged.
        /// </summary>
        private void ButtonClearAll_OnClick(object sender, RoutedEventArgs e)
        {
            controller.PseudocomponentsCalculator.Clear();
            dataGridPseudocomponents.DataContext = new PseudocomponentViewModel();
            dataGridPseudocomponentsExtended.DataContext = dataGridPseudocomponents.DataContext;
            dataGridPseudocomponents.Items.Refresh();
            dataGridPseudocomponentsExtended.Items.Refresh();
        }

        /// <summary>
        /// Adds a blank row; only the extended grid's items are refreshed explicitly.
        /// </summary>
        private void ButtonAddComponent_OnClick(object sender, RoutedEventArgs e)
        {
            AddEmptyPseudocomponent();
            dataGridPseudocomponentsExtended.Items.Refresh();
        }

        /// <summary>
        /// Marks the set as edited, records which inputs the user typed, and validates names in the
        /// standard grid. Only text columns are checked; combo box columns return at the type test.
        /// </summary>
        private void DataGridPseudocomponents_OnCellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            UnsavedEdits = true;
            var header = e.Column.Header;
            if (!(e.EditingElement is TextBox textBox)) { return;}
            var component = textBox.DataContext as PseudocomponentModel;
            // A flag is set only for a parsed non-zero value in the molar mass, specific gravity
            // or carbon number column; entering "0" or text that does not parse sets nothing, and
            // flags are never cleared here.
            if (double.TryParse(textBox.Text, out var val))
            {
                if (val != 0 && header.Equals(colMolarMass.Header.ToString()))
                {
                    component.MWInputText = true;
                }
                else if (val != 0 && header.Equals(colSpecificGravity.Header.ToString()))
                {
                    component.SGInputText = true;
                }
                else if (val != 0 && header.Equals(colCarbonNumber.Header.ToString()))
                {
                    component.CNInputText = true;
                }
            }

            // Setting e.Cancel keeps the cell in edit mode, which makes CommitPseudocomponentEdits
            // return false and blocks Calculate, Save and Generate Batch until the name is fixed.
            if (header.Equals(colPseudocomponent.Header.ToString()))
            {
                if (textBox.Text == null || textBox.Text.Length == 0)
                {
                    Misc.ProcessMessage(new PseudocomponentNameRequired());
                    e.Cancel = true;
                    return;
                }

                if (IsComponentNameAlreadyPresent(textBox.Text, component.ID))
                {
                    Misc.ProcessMessage(new PseudocomponentDuplicateName());
                    // A duplicate name is blanked before cancelling, so the user must type a new
                    // one; unique names matter because deletion works by name.
                    textBox.Text = "";
                    e.Cancel = true;
                }
            }
        }

        /// <summary>
        /// Pending edits are committed first; the batch window is modal, so the BatchAdded check
        /// runs only after it closes.
        /// </summary>
        private void ButtonGenerateBatch_OnClick(object sender, RoutedEventArgs e)
        {
            if (!CommitPseudocomponentEdits())
            {
                return;
            }

            if (pseudocomponentGenerateBatch?.IsLoaded != true)
            {
                pseudocomponentGenerateBatch = new PseudocomponentGenerateBatch(controller, this);
                pseudocomponentGenerateBatch.ShowDialog();
            }

            // After a batch is added, the rows are rebuilt from scratch from the calculator,
            // replacing what was on screen.
            if (controller.PseudocomponentsCalculator.BatchAdded)
            {
                dataGridPseudocomponents.DataContext = new PseudocomponentViewModel();
                dataGridPseudocomponentsExtended.DataContext = dataGridPseudocomponents.DataContext;
                UpdateBindableCollection("Add", dataGridPseudocomponents);
            }
        }

        /// <summary>
        /// Raises the wheel delta again as a MouseWheelEvent on the outer scroll viewer, so
        /// scrolling over a grid moves the whole view.
        /// </summary>
        private void DataGridPseudocomponents_OnPreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            var eventArg = new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
            {
                RoutedEvent = MouseWheelEvent
            };
            PseudoScrollViewer.RaiseEvent(eventArg);
        }

        /// <summary>
        /// Copies only after a calculation or load has made the output valid. Both grids share one
        /// view model, so the tab only selects the "Standard" or "Extended" format.
        /// </summary>
        private void ButtonCopyData_OnClick(object sender, RoutedEventArgs e)
        {
            if (controller.PseudocomponentsCalculator.OutputValid)
            {
                if (tabStandardProperties.IsSelected)
                {
                    var mc = dataGridPseudocomponents.DataContext as PseudocomponentViewModel;
                    Clipboard.SetText(mc.ToClipboardString("Standard"));
                }
                else if (tabExtendedProperties.IsSelected)
                {
                    var mc = dataGridPseudocomponentsExtended.DataContext as PseudocomponentViewModel;
                    Clipboard.SetText(mc.ToClipboardString("Extended"));
                }

                Misc.ProcessMessage(new CopiedToClipboard());
            }
            else
            {
                Misc.ProcessMessage(new NoDataToCopy());
            }
        }

        /// <summary>
        /// Fires on every close of the drop-down, even when the selection did not change, so the
        /// load guard decides whether anything happens.
        /// </summary>
        private void ComboBoxPseudocomponentSet_DropDownClosed(object sender, EventArgs e)
        {
            PseudocomponentSetLoad(comboBoxPseudocomponentSet.SelectedItem as string);
        }

        /// <summary>
        /// Uses the current name; Save is disabled for the default entry, so this normally
        /// overwrites an existing file.
        /// </summary>
        private void ButtonPseudocomponentSetSave_Click(object sender, RoutedEventArgs e)
        {
            PseudocomponentSetSave(customPseudocomponentSet);
        }

        private void ButtonPseudocomponentSetSaveAs_Click(object sender, RoutedEventArgs e)
        {
            PseudocomponentSetSave();
        }

        /// <summary>
        /// Only file-backed sets can be deleted. After the user confirms, the grid is reset to the
        /// default entry and the controller's set list is reloaded. If the active component set was
        /// the deleted one, the first remaining set becomes active.
        /// </summary>
        private void ButtonPseudocomponentSetDelete_Click(object sender, RoutedEventArgs e)
        {
            if (customPseudocomponentSet != defaultCustomPseudocomponentSet)
            {
                var path = Path.Combine(TFCalculator.PseudocomponentSetsDirectory, customPseudocomponentSet + ".txt");
                if (File.Exists(path))
                {
                    if (Misc.ProcessMessage(new DeleteSavedFile()) == MessageBoxResult.Yes)
                    {
                        File.Delete(path);
                        // The name is kept because the load below replaces
                        // customPseudocomponentSet with the default.
                        var deletedPseudocomponentSet = customPseudocomponentSet;

                        PseudocomponentSetLoad(defaultCustomPseudocomponentSet);
                        controller.ComponentSets.LoadPseudocomponentSets();

                        if (controller.ComponentSet.Name == deletedPseudocomponentSet)
                        {
                            controller.ComponentSet = controller.ComponentSets.Items[0];
                        }
                    }
                }
                else
                {
                    Misc.ProcessMessage(new FileNotFound(path));
                }
            }
        }

        /// <summary>
        /// A ContextMenu is not part of the grid's visual tree, so it is given the grid's
        /// DataContext by hand when it opens.
        /// </summary>
        public void OnContextMenuOpened(object sender, RoutedEventArgs args)
        {
            (sender as ContextMenu).DataContext = dataGridPseudocomponents.DataContext;
        }

        /// <summary>
        /// Takes the row from the first selected cell of the grid the menu belongs to, so a cell
        /// must be selected. Grid values are synced into the calculator first so other rows' edits
        /// survive, then the component is deleted by name and the rows are rebuilt.
        /// </summary>
        public void ContextDeletePseudocomponent(object sender, RoutedEventArgs e)
        {
            var selectedItem =
                (PseudocomponentModel)((DataGrid)((ContextMenu)((MenuItem)sender).Parent).PlacementTarget)
                .SelectedCells[0].Item;

            UpdatePseudocomponentCalculator();
            controller.PseudocomponentsCalculator.DeleteComponent(selectedItem.ComponentName);
            dataGridPseudocomponents.DataContext = new PseudocomponentViewModel();
            dataGridPseudocomponentsExtended.DataContext = dataGridPseudocomponents.DataContext;
            UpdateBindableCollection("Add", dataGridPseudocomponents);
        }

        private void DataGridPseudocomponents_AddingNewItem(object sender, AddingNewItemEventArgs e)
        {
        }

        /// <summary>
        /// The calculator is synced before the modal conversion window opens, so the conversion
        /// sees the grid values. If the conversion succeeds, the composition tab is focused and
        /// this window closes, which still runs the closing save and add-to-mixture steps.
        /// </summary>
        private void ButtonConvertToDefinedComposition_Click(object sender, RoutedEventArgs e)
        {
            if (pinaToDefinedComponentsWindow?.IsLoaded != true)
            {
                UpdatePseudocomponentCalculator();
                pinaToDefinedComponentsWindow = new PINAToDefinedComponentsWindow(controller);
                pinaToDefinedComponentsWindow.ShowDialog();
            }

            if (controller.PseudocomponentsCalculator.ConvertedToDefinedComposition)
            {
                mainWindow.tabComposition.Focus();
                Close();
            }
        }

        /// <summary>
        /// Edits in the extended grid only mark the set as changed; no values are validated here.
        /// </summary>
        private void DataGridPseudocomponentsExtended_CellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            UnsavedEdits = true;
        }

        /// <summary>
        /// Returns focus to the main window once this window has closed.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            mainWindow?.Focus();
        }
    }
}
