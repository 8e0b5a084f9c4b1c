/*
 * Characterises a plus fraction into single pseudocomponents through a native routine, shows them
 * in a table, and then either appends them to the shared PseudocomponentsCalculator or runs its
 * lumping. The five input boxes enable Characterise once all hold text, and CheckValidInput parses
 * them before the native call. A successful run refills the rows of
 * CharacterisationResultsViewModel and enables Convert, which copies those rows into the
 * calculator, sets CharacterisationAdded and closes. Cancel clears that flag, and Lump calls
 * RunLump instead. CharacterisationModel is MainGrid's DataContext for the inputs, and
 * CharacterisationResultsModel is one table row.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Input;
using ThermoFAST.WpfControls;
using ThermoFAST.Message;
using ThermoFAST.Pseudocomponents;
using ThermoFAST.Utility;
using Caliburn.Micro;
using ThermoFAST.Dll;
using ThermoFAST.PureFluid;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Interaction logic for PseudocomponentCharacterisation.xaml
    /// </summary>
    public partial class PseudocomponentCharacterisation : Window
    {
        /// <summary>
        /// The calculator shared with the caller; this window reads its carbon numbers and writes
        /// rows, flags and lumping requests into its PseudocomponentsCalculator.
        /// </summary>
        readonly TFCalculator controller;

        /// <summary>
        /// Initialise characterisatino for large number of pseudocomponents
        /// </summary>
        public PseudocomponentCharacterisation(TFCalculator controller)
        {
            this.controller = controller;
            InitializeComponent();
            comboBoxSolidFormationType.ItemsSource = SolidFormationType.Items;
            // Form defaults: HighestIndex starts at the largest existing carbon number rounded to
            // an int, so 26.4 gives 26. MolecularWeightPlus and IndexPlus keep their default of 0.
            MainGrid.DataContext = new CharacterisationModel()
            {
                Alpha = 1,
                NumberPseudocomponentsPlus = 20,
                MoleFractionPlus = 1.0,
                SolidFormationType = SolidFormationType.Won.Name,
                HighestIndex = (int)Math.Round(controller.PseudocomponentsCalculator.CarbonNumber.Max()),
                NumberLumpedPseudocomponents = 10
            };
            dataGridCharacterisation.DataContext = new CharacterisationResultsViewModel();
            // Convert stays off until a characterisation has produced rows, and LumpOutputValid is
            // cleared as the dialog opens.
            buttonConvert.IsEnabled = false;
            controller.PseudocomponentsCalculator.LumpOutputValid = false;
        }

        /// <summary>
        /// Single characterisation validation
        /// </summary>
        private void NumberValidationTextBox(object sender, TextCompositionEventArgs e)
        {
            // A typed chunk is rejected if it holds any character other than a digit, a point or a
            // minus; setting Handled stops WPF from inserting it. Order is not checked, so text
            // such as "1-2" gets through here and fails later in TryParse.
            Regex regex = new Regex("[^0-9.-]+");
            e.Handled = regex.IsMatch(e.Text);
        }

        /// <summary>
        /// Check whether values are valid
        /// </summary>
        private bool CheckValidInput()
        {
            // Text that is not a number, such as a lone minus or point, is invalid too.
            bool invalid = !(double.TryParse(molecularWeightTextBox.Text, out double molecularWeightPlus)
                & int.TryParse(numberPseudocomponentsTextBox.Text, out int numberPseudocomponentsPlus)
                & double.TryParse(moleFractionTextBox.Text, out double moleFractionPlus)
                & double.TryParse(alphaTextBox.Text, out double alpha)
                & int.TryParse(numberIndexPlusTextBox.Text, out int indexPlus));

            // Check that userinput is valid
            if (molecularWeightPlus <= 0 || numberPseudocomponentsPlus <= 0 || moleFractionPlus <= 0 || alpha <= 0 || indexPlus <= 0)
                invalid = true;

            // True means invalid, so callers stop on true. The non-short-circuit & runs every
            // TryParse, and a failed parse leaves its value at 0, which the range check also
            // catches.
            return invalid;
        }

        /// <summary>
        /// Checks only that all five boxes are non-empty. Whether the text parses is left to
        /// CheckValidInput when Characterise is clicked.
        /// </summary>
        private void SetButtonVisibility()
        {
            if (molecularWeightTextBox.Text != string.Empty && numberIndexPlusTextBox.Text != string.Empty && alphaTextBox.Text != string.Empty && moleFractionTextBox.Text != string.Empty && numberPseudocomponentsTextBox.Text != string.Empty)
                buttonCharacterise.IsEnabled = true;
            else
                buttonCharacterise.IsEnabled = false;
        }

        /// <summary>
        /// A ContextMenu opens in its own popup outside the window's visual tree, so it does not
        /// inherit the grid's DataContext. It is handed the results view model each time it opens.
        /// </summary>
        private void OnContextMenuOpened(object sender, RoutedEventArgs e)
        {
            (sender as System.Windows.Controls.ContextMenu).DataContext = dataGridCharacterisation.DataContext;
        }

        /// <summary>
        /// Each input box's TextChanged handler re-evaluates the Characterise button.
        /// </summary>
        private void MolecularWeightTextBox_TextChanged(object sender, System.Windows.Controls.TextChangedEventArgs e)
        {
            SetButtonVisibility();
        }

        private void NumberPseudocomponentsTextBox_TextChanged(object sender, System.Windows.Controls.TextChangedEventArgs e)
        {
            SetButtonVisibility();
        }

        /// <summary>
        /// Runs the native characterisation and rebuilds the results table. Nothing changes if
        /// validation, the call or its error code fails.
        /// </summary>
        private void ButtonCharacterise_Click(object sender, RoutedEventArgs e)
        {
            if (CheckValidInput())
                return;

            CharacterisationModel characterisationModel = MainGrid.DataContext as CharacterisationModel;
            double alpha = characterisationModel.Alpha;
            double molecularWeightPlus = characterisationModel.MolecularWeightPlus;
            int numberPseudocomponentsPlus = characterisationModel.NumberPseudocomponentsPlus;
            // Calculate plus fractions and results
            double indexPlus = 14 * characterisationModel.IndexPlus - 6;
            // One column per requested pseudocomponent. As read back below, row 0 is a mole
            // fraction before scaling by MoleFractionPlus, row 1 is molar mass and row 2 is
            // specific gravity.
            double[,] XM = new double[3, numberPseudocomponentsPlus];
            // Stays 0 unless the routine reports an error code.
            int ier = 0;
            try
            {
                // The native routine gets local copies, so it cannot change the model's values.
                // Its indexPlus argument is 14 × IndexPlus − 6, not the carbon number; for C7 that
                // is 92. Any exception or nonzero ier is reported as DllError and the table keeps
                // its previous rows.
                Subroutine.dtlpsd(ref alpha, ref indexPlus, ref molecularWeightPlus, ref numberPseudocomponentsPlus, XM, ref ier);
            }
            catch
            {
                controller.Messages.Enqueue(new DllError());
                return;
            }
            if (ier != 0)
            {
                controller.Messages.Enqueue(new DllError(ier));
                return;
            }
            CharacterisationResultsViewModel resultsModel = dataGridCharacterisation.DataContext as CharacterisationResultsViewModel;
            // Reset characterisation table
            resultsModel.CharacterisationRow.Clear();
            // Update row
            for (int i = 0; i < numberPseudocomponentsPlus; i++)
            {

                // With IndexPlus 7 and 20 pseudocomponents, the rows are named C7 to C25 and then
                // C26+. An XM row-0 value of 0.1 with MoleFractionPlus 0.3 is stored as 0.03.
                resultsModel.CharacterisationRow.Add(new CharacterisationResultsModel()
                {
                    ComponentName = $"C{characterisationModel.IndexPlus + i}" + (i == numberPseudocomponentsPlus - 1 ? "+" : ""),
                    MoleFraction = XM[0, i] * characterisationModel.MoleFractionPlus,
                    MolarMass = XM[1, i],
                    SpecificGravity = XM[2, i],
                });
            }
            // Once enabled, Convert stays on through later failed runs, which leave the previous
            // rows in place.
            buttonConvert.IsEnabled = true;
        }

        private void ButtonCancel_Click(object sender, RoutedEventArgs e)
        {
            // Records that no characterisation was appended before closing.
            controller.PseudocomponentsCalculator.CharacterisationAdded = false;
            Close();
        }

        private void NumberIndexPlusTextBox_TextChanged(object sender, System.Windows.Controls.TextChangedEventArgs e)
        {
            SetButtonVisibility();
        }

        private void MoleFractionTextBox_TextChanged(object sender, System.Windows.Controls.TextChangedEventArgs e)
        {
            SetButtonVisibility();
        }

        private void AlphaTextBox_TextChanged(object sender, System.Windows.Controls.TextChangedEventArgs e)
        {
            SetButtonVisibility();
        }

        private void ButtonConvert_Click(object sender, RoutedEventArgs e)
        {
            // Save results to first appropriate
            CharacterisationModel characterisationModel = MainGrid.DataContext as CharacterisationModel;
            CharacterisationResultsViewModel resultsModel = dataGridCharacterisation.DataContext as CharacterisationResultsViewModel;

            // The rows of the last characterisation are converted, even if the count box has
            // changed since.
            int numberPlusCharacterisation = resultsModel.CharacterisationRow.Count;
            // The start index is taken once. NumberPseudocomponents grows by one per row inside
            // the loop, so the end bound stays fixed. With 5 existing components and 20 rows,
            // slots 5 to 24 are written and the count ends at 25. Writes go by index past the
            // current count, so the calculator's collections must already have those slots.
            int numberPseudocomponents = controller.PseudocomponentsCalculator.NumberPseudocomponents;
            // Overwrite pseudocomponent results with results
            for (int i = numberPseudocomponents; i < numberPlusCharacterisation + numberPseudocomponents; i++)
            {
                controller.PseudocomponentsCalculator.MoleFraction[i] = resultsModel.CharacterisationRow[i - numberPseudocomponents].MoleFraction;
                controller.PseudocomponentsCalculator.ComponentNames[i] = resultsModel.CharacterisationRow[i - numberPseudocomponents].ComponentName;
                controller.PseudocomponentsCalculator.MolarMass[i] = resultsModel.CharacterisationRow[i - numberPseudocomponents].MolarMass;
                controller.PseudocomponentsCalculator.SpecificGravity[i] = resultsModel.CharacterisationRow[i - numberPseudocomponents].SpecificGravity;
                controller.PseudocomponentsCalculator.NumberPseudocomponents++;
                // Each appended row is typed as a normal pseudocomponent.
                controller.PseudocomponentsCalculator.ComponentType[i] = PseudocomponentType.Normal.Name;
            }

            // Marks that rows were appended before the window closes.
            controller.PseudocomponentsCalculator.CharacterisationAdded = true;
            Close();
        }

        private void ButtonCopy_Click(object sender, RoutedEventArgs e)
        {
            // Copies the table as tab-separated text, then posts a confirmation message.
            Clipboard.SetText((dataGridCharacterisation.DataContext as CharacterisationResultsViewModel).ToClipboardString());
            Misc.ProcessMessage(new CopiedToClipboard());
        }

        /// <summary>
        /// Finally lumps the single components and closes
        /// </summary>
        private void ButtonLump_Click(object sender, RoutedEventArgs e)
        {
            // Lumping reads only HighestIndex, NumberLumpedPseudocomponents and
            // SolidFormationType, and does not require a characterisation run first. The window
            // closes as soon as RunLump returns, without touching CharacterisationAdded.
            CharacterisationModel characterisationModel = MainGrid.DataContext as CharacterisationModel;
            int highestIndex = characterisationModel.HighestIndex;
            int numberLumpedPseudocomponents = characterisationModel.NumberLumpedPseudocomponents;
            string solidFormationType = characterisationModel.SolidFormationType;
            controller.PseudocomponentsCalculator.RunLump(highestIndex, numberLumpedPseudocomponents, solidFormationType);
            Close();
        }
    }

    /// <summary>
    /// Input values for the dialog. Each setter stores the value and raises PropertyChanged even
    /// when the value is unchanged.
    /// </summary>
    public class CharacterisationModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        private double _molecularWeightPlus;
        public double MolecularWeightPlus
        {
            get => _molecularWeightPlus;
            set
            {
                _molecularWeightPlus = value;
                OnPropertyChanged("MolecularWeightPlus");
            }
        }

        private double _moleFractionPlus;
        public double MoleFractionPlus
        {
            get => _moleFractionPlus;
            set
            {
                _moleFractionPlus = value;
                OnPropertyChanged("MoleFractionPlus");
            }
        }

        private int _numberPseudocomponentsPlus;
        public int NumberPseudocomponentsPlus
        {
            get => _numberPseudocomponentsPlus;
            set
            {
                _numberPseudocomponentsPlus = value;
                OnPropertyChanged("NumberPseudocomponentsPlus");
            }
        }

        private double _alpha;
        public double Alpha
        {
            get => _alpha;
            set
            {
                _alpha = value;
                OnPropertyChanged("Alpha");
            }
        }

        /// <summary>
        /// First index used in the row names. ButtonCharacterise_Click converts it to 14 ×
        /// IndexPlus − 6 for the native routine.
        /// </summary>
        private int _indexPlus;
        public int IndexPlus
        {
            get => _indexPlus;
            set
            {
                _indexPlus = value;
                OnPropertyChanged("IndexPlus");
            }
        }

        /// <summary>
        /// Used only as an argument to RunLump.
        /// </summary>
        private int _highestIndex;
        public int HighestIndex
        {
            get => _highestIndex;
            set
            {
                _highestIndex = value;
                OnPropertyChanged("HighestIndex");
            }
        }

        private int _numberLumpedPseudocomponents;
        public int NumberLumpedPseudocomponents
        {
            get => _numberLumpedPseudocomponents;
            set
            {
                _numberLumpedPseudocomponents = value;
                OnPropertyChanged("NumberLumpedPseudocomponents");
            }
        }

        private string _solidFormationType;
        public string SolidFormationType
        {
            get => _solidFormationType;
            set
            {
                _solidFormationType = value;
                OnPropertyChanged("SolidFormationType");
            }
        }

        protected void OnPropertyChanged(string name)
        {
            // The delegate is copied to a local before the call, so a handler removed on another
            // thread between the check and the invoke cannot cause a null call. With no
            // subscribers, nothing is raised.
            PropertyChangedEventHandler handler = PropertyChanged;
            handler?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }

    /// <summary>
    /// One row of the results table. It is built by ButtonCharacterise_Click and read by
    /// ButtonConvert_Click and ToClipboardString.
    /// </summary>
    public class CharacterisationResultsModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        private string _componentName;
        public string ComponentName
        {
            get => _componentName;
            set
            {
                _componentName = value;
                OnPropertyChanged("ComponentName");
            }
        }

        private double _molarMass;
        public double MolarMass
        {
            get => _molarMass;
            set
            {
                _molarMass = value;
                OnPropertyChanged("MolarMass");
            }
        }

        private double _moleFraction;
        public double MoleFraction
        {
            get => _moleFraction;
            set
            {
                _moleFraction = value;
                OnPropertyChanged("MoleFraction");
            }
        }

        private double _specificGravity;
        public double SpecificGravity
        {
            get => _specificGravity;
            set
            {
                _specificGravity = value;
                OnPropertyChanged("SpecificGravity");
            }
        }

        protected void OnPropertyChanged(string name)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            handler?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }

    /// <summary>
    /// A Caliburn.Micro Screen that is the DataContext of both the results grid and its context
    /// menu.
    /// </summary>
    public class CharacterisationResultsViewModel : Screen
    {
        private BindableCollection<CharacterisationResultsModel> _characterisationRow;
        /// <summary>
        /// ButtonCharacterise_Click clears and refills this collection in place rather than
        /// replacing it, so that path never raises this setter's notification.
        /// </summary>
        public BindableCollection<CharacterisationResultsModel> CharacterisationRow
        {
            get => _characterisationRow;
            set { _characterisationRow = value; NotifyOfPropertyChange(() => CharacterisationRow); }
        }

        /// <summary>
        /// Copy updated table to clipboard
        /// </summary>
        public string ToClipboardString()
        {
            // The output is a header line plus one line per row, with tabs between columns and
            // '\n' between lines and no trailing newline. An empty table yields only the header.
            string result = "Component Name\tMole Fraction\tMolar Mass (g/mol)\tSpecific Gravity";
            foreach (var model in CharacterisationRow)
            {
                result += $"\n{model.ComponentName}" + $"\t{Validation.FormatDouble(model.MoleFraction, string.Empty)}" + $"\t{Validation.FormatDouble(model.MolarMass, string.Empty)}" + $"\t{Validation.FormatDouble(model.SpecificGravity, string.Empty)}";
            }
            return result;
        }

        public CharacterisationResultsViewModel()
        {
            // Created non-null so Clear, Add and Count work before any characterisation has run.
            _characterisationRow = new BindableCollection<CharacterisationResultsModel>();
        }
    }
}
