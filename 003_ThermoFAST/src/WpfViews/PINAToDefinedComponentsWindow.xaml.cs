/*
 * Turns pseudocomponent rows into defined components in the user mixture. Each row holds a name, a
 * mole fraction, a carbon number and a P/I/N/A split. The grid binds to a CompositionViewModel's
 * BindableCollection of CompositionModel rows. PopulateFromString writes pasted text into the
 * PseudocomponentsCalculator arrays, and PopulateBindableCollection copies those arrays into rows.
 * Calculate reads the rows back from the grid, so grid edits are what get converted. Each added
 * component moves from AvailableComponents to SelectedComponents, CompleteAdding runs once after
 * all rows, and both Calculate and Cancel set ConvertedToDefinedComposition before closing.
 */
using Caliburn.Micro;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using ThermoFAST.Dll;
using ThermoFAST.Pseudocomponents;
using ThermoFAST.PureFluid;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Window for inputting user PINA data and converting it to defined hydrocarbons
    /// </summary>
    public partial class PINAToDefinedComponentsWindow
    {
        public PseudocomponentViewWindow PseudoComponentViewWindow { get; }

        /// <summary>
        /// Its PseudocomponentsCalculator arrays hold the source data, and its UserMixture and
        /// component lists receive the result.
        /// </summary>
        private readonly TFCalculator controller;

        /// <summary>
        /// Creates the PINA conversion window, filling the grid from the controller's pseudocomponents
        /// </summary>
        public PINAToDefinedComponentsWindow(TFCalculator controller)
        {
            this.controller = controller;

            InitializeComponent();

            // Both branches start with an empty view model; only a nonzero count copies existing
            // pseudocomponents in.
            if (controller.PseudocomponentsCalculator.NumberPseudocomponents == 0)
            {
                dataGridComposition.DataContext = new CompositionViewModel();
            }
            else
            {
                dataGridComposition.DataContext = new CompositionViewModel();
                PopulateBindableCollection();
            }
        }

        /// <summary>
        /// Overwrites existing rows in place by index, so at least NumberPseudocomponents rows must
        /// already exist. MoleFraction is not refreshed, and rows past the count are left alone.
        /// </summary>
        public void UpdateBindableCollection()
        {
            CompositionViewModel viewModel = dataGridComposition.DataContext as CompositionViewModel;

            for (int i = 0; i < controller.PseudocomponentsCalculator.NumberPseudocomponents; i++)
            {
                viewModel.CompositionRow[i].ComponentName = controller.PseudocomponentsCalculator.ComponentNames[i];
                viewModel.CompositionRow[i].CarbonNumber = controller.PseudocomponentsCalculator.CarbonNumber[i];
                viewModel.CompositionRow[i].ParaffinMoleFraction = controller.PseudocomponentsCalculator.ParaffinMoleFraction[i];
                viewModel.CompositionRow[i].IsoParaffinMoleFraction = controller.PseudocomponentsCalculator.IsoParaffinMoleFraction[i];
                viewModel.CompositionRow[i].NaphtheneMoleFraction = controller.PseudocomponentsCalculator.NaphtheneMoleFraction[i];
                viewModel.CompositionRow[i].AromaticMoleFraction = controller.PseudocomponentsCalculator.AromaticMoleFraction[i];
            }
        }

        /// <summary>
        /// Appends one row per pseudocomponent from index first on, without clearing existing rows.
        /// </summary>
        public void PopulateBindableCollection(int first = 0)
        {
            CompositionViewModel viewModel = dataGridComposition.DataContext as CompositionViewModel;

            for (int i = first; i < controller.PseudocomponentsCalculator.NumberPseudocomponents; i++)
                viewModel.CompositionRow.Add(new CompositionModel
                {
                    ComponentName = controller.PseudocomponentsCalculator.ComponentNames[i],
                    MoleFraction = controller.PseudocomponentsCalculator.MoleFraction[i],
                    CarbonNumber = controller.PseudocomponentsCalculator.CarbonNumber[i],
                    ParaffinMoleFraction = controller.PseudocomponentsCalculator.ParaffinMoleFraction[i],
                    IsoParaffinMoleFraction = controller.PseudocomponentsCalculator.IsoParaffinMoleFraction[i],
                    NaphtheneMoleFraction = controller.PseudocomponentsCalculator.NaphtheneMoleFraction[i],
                    AromaticMoleFraction = controller.PseudocomponentsCalculator.AromaticMoleFraction[i]
                });
        }

        /// <summary>
        /// Splits on '\n' and trims each line, which also drops the '\r' of CRLF text, then splits
        /// on tabs. Lines whose lowercased first cell starts with "name" or "component" are skipped
        /// as headers. A missing or unparsable cell becomes 0, using the current culture's number
        /// format. For example, "C7\t0.2\t7\t0.5\t0.3\t0\t0.2" stores name "c7", mole fraction 0.2,
        /// carbon number 7 and P/I/N/A of 0.5/0.3/0/0.2. A line holding only "\r" is not empty
        /// before trimming, so it becomes an all-zero row with an empty name.
        /// </summary>
        public void PopulateFromString(string data)
        {
            int first = controller.PseudocomponentsCalculator.NumberPseudocomponents;
            int counter = first;
            foreach (var line in data.Split('\n'))
            {
                if (string.IsNullOrEmpty(line)) continue;
                string[] splitStrings = line.Trim().Split('\t');

                string name = splitStrings[0].ToLower();
                if (name.StartsWith("name") || name.StartsWith("component")) continue;

                // Rows are written after the pseudocomponents already held.
                controller.PseudocomponentsCalculator.ComponentNames[counter] = name;
                controller.PseudocomponentsCalculator.MoleFraction[counter] = splitStrings.Length > 1 && double.TryParse(splitStrings[1], out double mw) ? mw : 0;
                controller.PseudocomponentsCalculator.CarbonNumber[counter] = splitStrings.Length > 2 && double.TryParse(splitStrings[2], out double carbon) ? carbon : 0;
                controller.PseudocomponentsCalculator.ParaffinMoleFraction[counter] = splitStrings.Length > 3 && double.TryParse(splitStrings[3], out double paraffin) ? paraffin : 0;
                controller.PseudocomponentsCalculator.IsoParaffinMoleFraction[counter] = splitStrings.Length > 4 && double.TryParse(splitStrings[4], out double isoparaffin) ? isoparaffin : 0;
                controller.PseudocomponentsCalculator.NaphtheneMoleFraction[counter] = splitStrings.Length > 5 && double.TryParse(splitStrings[5], out double naphthene) ? naphthene : 0;
                controller.PseudocomponentsCalculator.AromaticMoleFraction[counter] = splitStrings.Length > 6 && double.TryParse(splitStrings[6], out double aromatic) ? aromatic : 0;

                controller.PseudocomponentsCalculator.NumberPseudocomponents++;
                counter++;
            }
            // Appends the pasted rows to the ones already in the grid.
            PopulateBindableCollection(first);
        }

        private void OnContextMenuOpened(object sender, RoutedEventArgs e)
        {
            (sender as ContextMenu).DataContext = this.dataGridComposition.DataContext;
        }

        private void ButtonCalculate_OnClick(object sender, RoutedEventArgs e)
        {
            // Reads the grid's rows rather than the calculator arrays, so edits made in the grid
            // are converted.
            List<CompositionModel> compositions = dataGridComposition.ItemsSource.Cast<CompositionModel>().ToList();
            for (int counter = 0; counter < compositions.Count; counter++)
            {
                // The carbon number is truncated, so 6.9 becomes 6.
                int carbonNumber = (int)compositions[counter].CarbonNumber;
                double moleFraction = compositions[counter].MoleFraction;
                string name = compositions[counter].ComponentName;

                // Rows outside 6 to 40, or with a mole fraction of zero or less, get a warning and
                // are skipped.
                if (carbonNumber > 40 || carbonNumber < 6 || moleFraction <= 0)
                {
                    MessageBox.Show($"Pseudocomponent {name} has an invalid carbon number {carbonNumber} not between 6 and 40, and will not be converted to defined components.", "ThermoFAST: Warning", MessageBoxButton.OK, MessageBoxImage.Warning);
                    continue;
                }

                double[] fractions = new double[4];
                // These letters build defined-component ids such as "C7P" or "C7A".
                string[] location = { "P", "I", "N", "A" };
                string[] names = new string[4];
                fractions[0] = compositions[counter].ParaffinMoleFraction;
                fractions[1] = compositions[counter].IsoParaffinMoleFraction;
                fractions[2] = compositions[counter].NaphtheneMoleFraction;
                fractions[3] = compositions[counter].AromaticMoleFraction;

                if (carbonNumber == 6)
                {
                    double total = fractions[0] + fractions[1] + fractions[2];
                    // An aromatic-only row keeps its zero P, I and N fractions.
                    if (total > 0)
                        for (int k = 0; k < 3; k++)
                            fractions[k] /= total;
                }

                // A type with no defined component for its id is zeroed so it drops out of the
                // sum. names stays null for zeroed or absent entries.
                for (int k = 0; k < 4; k++)
                {
                    if (fractions[k] <= 0) continue;
                    if (DefinedComponent.FromId($"C{carbonNumber}{location[k]}") == null)
                    {
                        fractions[k] = 0;
                    }
                    else
                    {
                        names[k] = DefinedComponent.FromId($"C{carbonNumber}{location[k]}").ToString();
                    }

                }

                // Renormalises the surviving types to sum to 1, then scales each by the row's mole
                // fraction. For example, a C7 row at 0.2 with 0.5/0.3/0/0.2, all types defined,
                // adds 0.1, 0.06 and 0.04.
                double sum = fractions.Sum();
                // A row with no fraction left has nothing to convert to.
                if (!(sum > 0))
                {
                    MessageBox.Show($"Pseudocomponent {name} has no PINA fraction with a defined component, and will not be converted to defined components.", "ThermoFAST: Warning", MessageBoxButton.OK, MessageBoxImage.Warning);
                    continue;
                }
                for (int k = 0; k < 4; k++)
                {
                    fractions[k] /= sum;
                    if (controller.UserMixture.ContainsComponent(names[k])) continue; ///need to be careful when switching back and forth between selected component windows
                    if (fractions[k] <= 0) continue;
                    // Looks the component up by name in the all-pure-components set, adds it to
                    // the mixture, and moves it from the available list to the selected list.
                    Component component = controller.ComponentSets.FromName(ComponentSet.AllPureComponents.Name).FromName(names[k]);
                    controller.UserMixture.AddComponent(component, fractions[k] * moleFraction, true);
                    controller.SelectedComponents.Items.Add(component);
                    controller.AvailableComponents.Items.Remove(component);
                }
            }

            // Called once after every row, even when nothing was added.
            controller.UserMixture.CompleteAdding();
            controller.PseudocomponentsCalculator.ConvertedToDefinedComposition = true;
            Close();
        }

        private void ButtonCancel_OnClick(object sender, RoutedEventArgs e)
        {
            // Leaves the mixture and component lists untouched.
            controller.PseudocomponentsCalculator.ConvertedToDefinedComposition = false;
            Close();
        }

        private void ButtonPaste_OnClick(object sender, RoutedEventArgs e)
        {
            string data = Clipboard.GetText();

            // Empty clipboard text is ignored. Otherwise the text is parsed and its rows are
            // appended to the grid.
            if (data != "")
            {
                PopulateFromString(data);
            }
        }
    }

    /// <summary>
    /// One grid row. Every setter raises PropertyChanged with its own property name, even when the
    /// value does not change, so grid cells refresh when UpdateBindableCollection writes into
    /// existing rows.
    /// </summary>
    public class CompositionModel : System.ComponentModel.INotifyPropertyChanged
    {
        #region Fields

        private string _componentName;
        private double _moleFraction;
        private double _carbonNumber;
        private double _paraffinMoleFraction;
        private double _isoParaffinMoleFraction;
        private double _naphtheneMoleFraction;
        private double _aromaticMoleFraction;

        #endregion Fields

        #region Events

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        #endregion Events

        #region Properties

        public string ComponentName
        {
            get { return _componentName; }
            set
            {
                _componentName = value;
                OnPropertyChanged("ComponentName");
            }
        }

        public double MoleFraction
        {
            get { return _moleFraction; }
            set
            {
                _moleFraction = value;
                OnPropertyChanged("MoleFraction");
            }
        }

        public double CarbonNumber
        {
            get { return _carbonNumber; }
            set
            {
                _carbonNumber = value;
                OnPropertyChanged("CarbonNumber");
            }
        }

        public double ParaffinMoleFraction
        {
            get { return _paraffinMoleFraction; }
            set
            {
                _paraffinMoleFraction = value;
                OnPropertyChanged("ParaffinMoleFraction");
            }
        }

        public double IsoParaffinMoleFraction
        {
            get { return _isoParaffinMoleFraction; }
            set
            {
                _isoParaffinMoleFraction = value;
                OnPropertyChanged("IsoParaffinMoleFraction");
            }
        }

        public double NaphtheneMoleFraction
        {
            get { return _naphtheneMoleFraction; }
            set
            {
                _naphtheneMoleFraction = value;
                OnPropertyChanged("NaphtheneMoleFraction");
            }
        }

        public double AromaticMoleFraction
        {
            get { return _aromaticMoleFraction; }
            set
            {
                _aromaticMoleFraction = value;
                OnPropertyChanged("AromaticMoleFraction");
            }
        }

        #endregion Properties

        #region Methods

        protected void OnPropertyChanged(string name)
        {
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(name));
        }

        #endregion Methods
    }

    /// <summary>
    /// Supplies the grid's ItemsSource. The constructor makes sure CompositionRow starts as an
    /// empty collection, not null, and replacing the collection notifies the binding through
    /// NotifyOfPropertyChange.
    /// </summary>
    public class CompositionViewModel : Screen
    {
        public CompositionViewModel()
        {
            _compositionRow = new BindableCollection<CompositionModel>();
        }

        private BindableCollection<CompositionModel> _compositionRow;

        public BindableCollection<CompositionModel> CompositionRow
        {
            get
            {
                return _compositionRow;
            }
            set
            {
                _compositionRow = value;
                NotifyOfPropertyChange(() => CompositionRow);
            }
        }
    }
}
