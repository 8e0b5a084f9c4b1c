/*
 * Adds a batch of pseudo-components to the fluid model through a modal dialog whose window reads
 * three numeric fields and two selections, checks them on every keystroke or selection change, and
 * enables the add button only while they pass. The same check, TryReadInput, gates both the live
 * button state and the final add, and it reads the controls directly rather than the bound
 * BatchModel. On a click, the parent view's calculator is refreshed, the batch is added,
 * controller messages are shown, and the dialog closes only if the calculator reports the batch as
 * added.
 */
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using ThermoFAST.WpfControls;

using System.ComponentModel;

namespace ThermoFAST.WpfViews
{
    public partial class PseudocomponentGenerateBatch : Window
    {
        private readonly TFCalculator controller;
        private readonly PseudocomponentViewWindow pseudocomponentViewWindow;
        private bool initialized;

        public PseudocomponentGenerateBatch(TFCalculator controller, PseudocomponentViewWindow pseudocomponentViewWindow)
        {
            this.controller = controller;
            this.pseudocomponentViewWindow = pseudocomponentViewWindow;
            // Cleared up front so a true value left over from an earlier batch can never be read
            // as a success from this dialog.
            this.controller.PseudocomponentsCalculator.BatchAdded = false;
            InitializeComponent();

            MainGrid.DataContext = new BatchModel();
            BasisComboBox.ItemsSource = Pseudocomponents.BatchBasis.Items;
            BasisComboBox.SelectedIndex = 0;
            componentTypeComboBox.ItemsSource = PureFluid.PseudocomponentType.ItemNames;
            componentTypeComboBox.SelectedIndex = 0;
            // Setting SelectedIndex above fires the selection handlers, which call
            // SetButtonVisibility; the flag stays false until both lists are filled so those early
            // calls return without validating. The call below then runs the first real check.
            initialized = true;
            SetButtonVisibility();
        }

        /// <summary>
        /// Checks in order: all three numbers, then both selections, then the range itself. The
        /// first failure supplies the error, and the generated values are thrown away, since only
        /// pass or fail matters here.
        /// </summary>
        private bool TryReadInput(out double minimum, out double maximum, out double interval, out string error)
        {
            minimum = maximum = interval = 0d;
            error = "Enter numeric minimum, maximum and interval values.";
            // Parsing uses the current culture and NumberStyles.Float, so "1e3" gives 1000, but
            // "1,000" fails because thousands separators are not allowed. Empty text also fails
            // and gives the numeric-entry message.
            if (!double.TryParse(MinTextBox.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, out minimum)
                || !double.TryParse(MaxTextBox.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, out maximum)
                || !double.TryParse(IntervalTextBox.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, out interval))
            {
                return false;
            }
            if (BasisComboBox.SelectedItem == null || componentTypeComboBox.SelectedItem == null)
            {
                error = "Select a batch basis and component type.";
                return false;
            }
            double[] unused;
            // The error text from here is whatever TryCreateValues reports; the current row count
            // of the parent view is part of the check.
            return Pseudocomponents.BatchBasis.TryCreateValues(minimum, maximum, interval, pseudocomponentViewWindow.PseudocomponentRowCount, out unused, out error);
        }

        private void BasisCombobox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ((BatchModel)MainGrid.DataContext).SelectedBasis = BasisComboBox.SelectedItem?.ToString();
            SetButtonVisibility();
        }

        private void ComponentTypeComboBox_OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ((BatchModel)MainGrid.DataContext).ComponentType = componentTypeComboBox.SelectedItem?.ToString();
            SetButtonVisibility();
        }

        private void ButtonBatch_OnClick(object sender, RoutedEventArgs e)
        {
            // Reset again so only the AddBatch call below can set the flag that decides whether
            // the dialog closes.
            controller.PseudocomponentsCalculator.BatchAdded = false;
            // Re-checks at click time instead of trusting the button state, because the button is
            // also reachable by focus and keyboard.
            if (!TryReadInput(out double minimum, out double maximum, out double interval, out string error))
            {
                validationTextBlock.Text = error;
                buttonBatch.IsEnabled = false;
                return;
            }
            // Must run before AddBatch so the batch is added to a calculator that holds the view's
            // current rows.
            pseudocomponentViewWindow.UpdatePseudocomponentCalculator();
            // The cast is valid because the basis list is filled from BatchBasis.Items.
            controller.PseudocomponentsCalculator.AddBatch((ThermoFAST.Pseudocomponents.BatchBasis)BasisComboBox.SelectedItem, PureFluid.PseudocomponentType.FromName(componentTypeComboBox.SelectedItem.ToString()), minimum, maximum, interval);
            if (controller.PseudocomponentsCalculator.BatchAdded)
            {
                pseudocomponentViewWindow.UnsavedEdits = true;
            }
            // Messages are shown whether or not the add worked, so a failed add leaves the dialog
            // open with its messages visible.
            Utility.Misc.ProcessMessages(controller.Messages);
            if (controller.PseudocomponentsCalculator.BatchAdded)
            {
                Close();
            }
        }

        private void ButtonCancel_OnClick(object sender, RoutedEventArgs e)
        {
            // Also reached by Escape through IsCancel; the flag is cleared so the caller never
            // sees a batch as added after a cancel.
            controller.PseudocomponentsCalculator.BatchAdded = false;
            Close();
        }

        private void MinTextBox_OnKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                MaxTextBox.Focus();
            }
        }

        private void MaxTextBox_OnKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                IntervalTextBox.Focus();
            }
        }

        private void IntervalTextBox_OnKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // Return here only moves focus to the add button and does not press it.
                buttonBatch.Focus();
            }
        }

        private void MinTextBox_OnTextChanged(object sender, TextChangedEventArgs e)
        {
            SetButtonVisibility();
        }

        private void MaxTextBox_OnTextChanged(object sender, TextChangedEventArgs e)
        {
            SetButtonVisibility();
        }

        private void IntervalTextBox_OnTextChanged(object sender, TextChangedEventArgs e)
        {
            SetButtonVisibility();
        }

        private void SetButtonVisibility()
        {
            if (!initialized)
            {
                return;
            }
            // Runs on every text change, so the button and the red message always reflect the
            // latest input.
            buttonBatch.IsEnabled = TryReadInput(out double unusedMinimum, out double unusedMaximum, out double unusedInterval, out string error);
            // A null error clears the message block rather than leaving old text.
            validationTextBlock.Text = error ?? string.Empty;
        }
    }

    /// <summary>
    /// Holds the dialog's bound values as raw strings, with no parsing or checks, and raises a
    /// change notice on every set.
    /// </summary>
    public class BatchModel : INotifyPropertyChanged
    {
        private string _minVal;
        private string _maxVal;
        private string _interval;
        private string _selectedBasis;
        private string _componentType;

        public event PropertyChangedEventHandler PropertyChanged;
        public string MinVal
        {
            get
            {
                return _minVal;
            }
            set
            {
                _minVal = value;
                OnPropertyChanged("MinVal");
            }
        }
        public string MaxVal
        {
            get
            {
                return _maxVal;
            }
            set
            {
                _maxVal = value;
                OnPropertyChanged("MaxVal");
            }
        }
        public string Interval
        {
            get
            {
                return _interval;
            }
            set
            {
                _interval = value;
                OnPropertyChanged("Interval");
            }
        }
        public string SelectedBasis
        {
            get
            {
                return _selectedBasis;
            }
            set
            {
                _selectedBasis = value;
                OnPropertyChanged("SelectedBasis");
            }
        }
        public string ComponentType
        {
            get
            {
                return _componentType;
            }
            set
            {
                _componentType = value;
                OnPropertyChanged("ComponentType");
            }
        }

        protected void OnPropertyChanged(string name)
        {
            // With no subscriber attached, the null-conditional call simply does nothing.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }
}
