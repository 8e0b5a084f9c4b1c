/*
 * Computes the self-diffusion coefficient of one mixture component at an entered pressure and
 * temperature, shows it as a table, and lets the user switch the diffusivity unit afterwards. The
 * constructor copies the starting pressure, temperature and units from the shared controller into
 * local properties, binds the text boxes to them and fills the unit and component selectors.
 * Calculate checks the inputs, builds a new pure-component calculator, runs it and, if the output
 * is valid, keeps it in resultCalculator and builds the grid columns from its table. Editing
 * pressure, temperature or component clears resultCalculator and hides the table, so Copy and the
 * unit switch act only on a result computed since the last such edit.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using ThermoFAST.Converters;
using ThermoFAST.Diffusion;
using ThermoFAST.Message;
using ThermoFAST.Mixture;
using ThermoFAST.Physical;
using ThermoFAST.Utility;

namespace ThermoFAST.WpfViews
{
    public partial class SelfDiffusionWindow : Window
    {
        /// <summary>
        /// Shared application calculator that supplies the mixture, the user units, the starting
        /// conditions and the message queue used for input errors.
        /// </summary>
        private readonly TFCalculator controller;
        private readonly Calculator calculator;
        private MixtureComponent selectedMixtureComponent;
        /// <summary>
        /// The last calculation whose output was valid; null means no result is on screen, and Copy
        /// and the diffusivity unit switch check this before acting.
        /// </summary>
        private TFCalculator resultCalculator;

        /// <summary>
        /// Backing values for the two-way text box bindings; the Calculate handler reads them
        /// rather than the text.
        /// </summary>
        public double LocalPressure { get; set; }
        public double LocalTemperature { get; set; }
        public Unit LocalPressureUnit { get; set; }
        public Unit LocalTemperatureUnit { get; set; }
        public Unit LocalDiffusitivityUnit { get; set; }

        /// <summary>
        /// Unit lists used as items sources for the three unit combo boxes.
        /// </summary>
        public System.Collections.IEnumerable PressureUnits
        { get { return Unit.CustomPressureUnits; } }

        public System.Collections.IEnumerable TemperatureUnits
        { get { return Unit.CustomTemperatureUnits; } }

        public System.Collections.IEnumerable DiffusitivityUnit
        { get { return Unit.CustomDiffusivityUnits; } }

        public SelfDiffusionWindow(TFCalculator controller)
        {
            InitializeComponent();
            this.controller = controller;
            this.calculator = controller.DiffusionCalculator;

            // The values are set before the bindings are created, so the text boxes show them when
            // the window opens.
            LocalPressure = controller.DiffusionCalculator.Pressure;
            LocalTemperature = controller.DiffusionCalculator.Temperature;
            LocalPressureUnit = controller.UserUnits.PressureUnit;
            LocalTemperatureUnit = controller.UserUnits.TemperatureUnit;
            LocalDiffusitivityUnit = controller.UserUnits.DiffusivityUnit;

            // With UpdateSourceTrigger.PropertyChanged each keystroke is pushed through
            // DoubleConverter into LocalPressure, not only when focus leaves the box.
            textBoxPressure.SetBinding(TextBox.TextProperty, new Binding("LocalPressure")
            {
                Source = this,
                Mode = BindingMode.TwoWay,
                UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged,
                Converter = new DoubleConverter()
            });

            textBoxTemperature.SetBinding(TextBox.TextProperty, new Binding("LocalTemperature")
            {
                Source = this,
                Mode = BindingMode.TwoWay,
                UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged,
                Converter = new DoubleConverter()
            });

            // ItemsSource is assigned before SelectedItem so the unit to select is already in each
            // list.
            comboBoxPressureUnit.ItemsSource = PressureUnits;
            comboBoxTemperatureUnit.ItemsSource = TemperatureUnits;
            comBoxDiffusitivityUnit.ItemsSource = DiffusitivityUnit;
            comboBoxPressureUnit.SelectedItem = LocalPressureUnit;
            comboBoxTemperatureUnit.SelectedItem = LocalTemperatureUnit;
            comBoxDiffusitivityUnit.SelectedItem = LocalDiffusitivityUnit;

            LoadSelectedComponents();
            PopulateInfoButton();
        }

        /// <summary>
        /// Fills the component selector from the user mixture and preselects the first item. With
        /// one component there is nothing to choose, so the selector and its label are collapsed.
        /// With no components neither branch runs and selectedMixtureComponent stays null, which
        /// Calculate reports as a missing selection.
        /// </summary>
        private void LoadSelectedComponents()
        {
            var mixtureItems = controller.UserMixture.Items;
            comboBoxSelectedComponent.ItemsSource = controller.UserMixture.Items;
            comboBoxSelectedComponent.DisplayMemberPath = "FluidComponent.Name";

            if (mixtureItems.Count == 1)
            {
                comboBoxSelectedComponent.SelectedIndex = 0;
                selectedMixtureComponent = controller.UserMixture.Items[0] as MixtureComponent;
                comboBoxSelectedComponent.Visibility= Visibility.Collapsed;
                labelComponent.Visibility = Visibility.Collapsed;
            }
            else if (mixtureItems.Count > 1)
            {
                comboBoxSelectedComponent.Visibility = Visibility.Visible;
                labelComponent.Visibility = Visibility.Visible;
                comboBoxSelectedComponent.SelectedIndex = 0;
                selectedMixtureComponent = mixtureItems[0] as MixtureComponent;
            }
        }

        /// <summary>
        /// Validation stops at the first failure and reports it through the controller's message
        /// queue. Each valid click builds a new calculator, so an earlier result is replaced only
        /// if the new run gives valid output.
        /// </summary>
        private void ButtonCalculate_Click(object sender, RoutedEventArgs e)
        {
            if (selectedMixtureComponent == null)
            {
                controller.Messages.Enqueue(new InvalidPhysicalQuantity("Please select a component."));
                Misc.ProcessMessages(controller.Messages);
                return;
            }

            // The bound properties are read once into locals so the checks and the calculation use
            // the same numbers.
            var localPressure = LocalPressure;
            var localTemperature = LocalTemperature;

            if (double.IsNaN(localPressure))
            {
                controller.Messages.Enqueue(new InvalidPhysicalQuantity("Please enter a valid pressure."));
                Misc.ProcessMessages(controller.Messages);
                return;
            }

            if (double.IsNaN(localTemperature))
            {
                controller.Messages.Enqueue(new InvalidPhysicalQuantity("Please enter a valid temperature."));
                Misc.ProcessMessages(controller.Messages);
                return;
            }

            LocalPressure = localPressure;
            LocalTemperature = localTemperature;
            LocalPressureUnit = comboBoxPressureUnit.SelectedItem as Unit;
            LocalTemperatureUnit = comboBoxTemperatureUnit.SelectedItem as Unit;
            LocalDiffusitivityUnit = comBoxDiffusitivityUnit.SelectedItem as Unit;

            var currentCalculator = BuildPureCalculator(selectedMixtureComponent, localPressure, localTemperature);
            // Clears the new calculator's queue before the run, so the messages shown at the end
            // come from this run.
            currentCalculator.Messages.Clear();

            // Run is skipped when the inputs are not valid; OutputValid then decides the failure
            // branch.
            if (currentCalculator.DiffusionCalculator.IsValid)
                currentCalculator.DiffusionCalculator.Run();

            if (currentCalculator.DiffusionCalculator.OutputValid)
            {
                resultCalculator = currentCalculator;
                PopulateInfoButton();
                // ItemsSource is set first; PopulateDiffusionCoefficientTable then replaces the
                // columns, binding them by property name and by index into Values.
                dataGridDiffusion.ItemsSource = resultCalculator.DiffusionCalculator.FickDiffusionCoefficientTable.Items;
                PopulateDiffusionCoefficientTable(dataGridDiffusion, resultCalculator.DiffusionCalculator.FickDiffusionCoefficientTable);
                titleDiffusion.Visibility = Visibility.Visible;
                dataGridDiffusion.Visibility = Visibility.Visible;
            }
            else
            {
                // The result is dropped on failure so Copy reports no data instead of copying an
                // earlier result.
                resultCalculator = null;
                titleDiffusion.Visibility = Visibility.Hidden;
                dataGridDiffusion.Visibility = Visibility.Hidden;
                currentCalculator.Messages.Enqueue(new DiffusionCalculationNotAllowed());
                Misc.ProcessMessages(currentCalculator.Messages);
            }

            Misc.ProcessMessages(currentCalculator.Messages);
        }

        /// <summary>
        /// Passes the units currently selected in the combo boxes, not the Local unit properties,
        /// so the run uses whatever is selected at click time.
        /// </summary>
        private TFCalculator BuildPureCalculator(MixtureComponent selectedComponent, double pressure, double temperature)
        {
            return PureDiffusionCalculator.Create(
                controller,
                selectedComponent,
                pressure,
                temperature,
                comboBoxPressureUnit.SelectedItem as Unit,
                comboBoxTemperatureUnit.SelectedItem as Unit,
                comBoxDiffusitivityUnit.SelectedItem as Unit);
        }

        /// <summary>
        /// Copies only when a valid result exists and its table has at least one row; otherwise the
        /// user is told there is nothing to copy.
        /// </summary>
        private void ButtonCopy_Click(object sender, RoutedEventArgs e)
        {
            if (resultCalculator != null && resultCalculator.DiffusionCalculator.FickDiffusionCoefficientTable.Items.Count > 0)
            {
                Clipboard.SetText(resultCalculator.DiffusionCalculator.FickDiffusionCoefficientTable.ToString());
                Misc.ProcessMessage(new CopiedToClipboard());
            }
            else
                Misc.ProcessMessage(new NoDataToCopy());
        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void Window_Closed(object sender, System.EventArgs e)
        {
            // The null-conditional skips the focus call when the application has no main window.
            Application.Current.MainWindow?.Focus();
        }

        /// <summary>
        /// Pressing Enter in the pressure box moves to the temperature box and selects its text, so
        /// the next value replaces the old one.
        /// </summary>
        private void TextBoxPressure_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                textBoxTemperature.Focus();
                textBoxTemperature.SelectAll();
            }
        }

        /// <summary>
        /// A changed input no longer matches the shown result, so the result is dropped and the
        /// table hidden until Calculate runs again.
        /// </summary>
        private void TextBoxPressure_TextChanged(object sender, TextChangedEventArgs e)
        {
            resultCalculator = null;
            titleDiffusion.Visibility = Visibility.Hidden;
            dataGridDiffusion.Visibility = Visibility.Hidden;
        }

        private void TextBoxTemperature_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter in the temperature box moves focus to Calculate, so a second Enter can press
            // it.
            if (e.Key == Key.Return)
                buttonCalculate.Focus();
        }

        private void TextBoxTemperature_TextChanged(object sender, TextChangedEventArgs e)
        {
            resultCalculator = null;
            titleDiffusion.Visibility = Visibility.Hidden;
            dataGridDiffusion.Visibility = Visibility.Hidden;
        }

        private void PopulateInfoButton()
        {
            infoButtonThermodynamicFactor.MessageTitle = "Self Diffusion Coefficient";
            infoButtonThermodynamicFactor.MessageBody = "The self-diffusion coefficient quantifies the random motion of molecules in a pure fluid. Even without a concentration gradient, molecules diffuse due to thermal motion. In low-density gases, the value is described by Chapman-Enskog kinetic theory. \n\nFor dense gases, liquids, and supercritical fluids, Thorne-Enskog theory introduces a correction for molecular crowding and correlated collisions, resulting in lower diffusion rates. The correction uses the radial distribution function at contact, g(σ), to account for non-ideal molecular interactions.";
        }

        /// <summary>
        /// The stored result belongs to the previous component, so it is cleared along with the
        /// table before the new selection is recorded.
        /// </summary>
        private void ComboBoxPureComponent_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            resultCalculator = null;
            titleDiffusion.Visibility = Visibility.Hidden;
            dataGridDiffusion.Visibility = Visibility.Hidden;
            selectedMixtureComponent = comboBoxSelectedComponent.SelectedItem as MixtureComponent;
        }

        /// <summary>
        /// Rebuilds all grid columns from the table's column names. The first two columns show
        /// PhaseName and ComponentName; each other column j+2 binds to Values[j]. For example, with
        /// a ColumnCount of 5, the loop adds three columns whose headers are columnNames[2] to
        /// columnNames[4], bound to Values[0] to Values[2].
        /// </summary>
        public void PopulateDiffusionCoefficientTable(DataGrid dataGrid, FickDiffusionCoefficientTable FickDiffusionCoefficientTable)
        {
            dataGrid.Columns.Clear();
            string[] columnNames = FickDiffusionCoefficientTable.ColumnNames;

            var column0 = new DataGridTextColumn
            {
                Header = columnNames[0],
                Binding = new Binding("PhaseName"),
                IsReadOnly = true
            };
            dataGrid.Columns.Add(column0);

            var column1 = new DataGridTextColumn
            {
                Header = columnNames[1],
                Binding = new Binding("ComponentName"),
                IsReadOnly = true
            };
            dataGrid.Columns.Add(column1);

            for (int j = 0; j < FickDiffusionCoefficientTable.ColumnCount - 2; j++)
            {
                var column = new DataGridTextColumn
                {
                    Header = columnNames[j + 2],
                    Binding = new Binding($"Values[{j}]")
                    {
                        Converter = (IValueConverter)FindResource("DoubleDisplayConverter")
                    },
                    IsReadOnly = true
                };
                dataGrid.Columns.Add(column);
            }
        }

        /// <summary>
        /// Records the new diffusivity unit even when there is no result, so the choice carries
        /// into the next calculation. With a result, the stored calculator's units are updated and
        /// its table recomputed in place, without a new run.
        /// </summary>
        private void ComBoxDiffusivityUnit_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (comBoxDiffusitivityUnit.SelectedItem == null)
                return;

            LocalDiffusitivityUnit = (Unit)comBoxDiffusitivityUnit.SelectedItem;
            if (resultCalculator == null)
                return;

            resultCalculator.UserUnits.DiffusivityUnit = LocalDiffusitivityUnit;
            resultCalculator.DiffusionCalculator.UpdateUnits(resultCalculator.UserUnits);
            // Setting ItemsSource to null and then back to the table rows makes the grid rebind,
            // and Refresh redraws the rows, so the converted values appear even if the row
            // collection is the same instance.
            dataGridDiffusion.ItemsSource = null;
            dataGridDiffusion.ItemsSource = resultCalculator.DiffusionCalculator.FickDiffusionCoefficientTable.Items;
            dataGridDiffusion.Items.Refresh();
        }
    }
}
