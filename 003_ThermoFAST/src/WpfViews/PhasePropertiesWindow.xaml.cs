/*
 * Hosts the phase-property calculation for the user's mixture and shows each phase's result over a
 * pressure or temperature sweep as an OxyPlot chart and as a data grid. The constructor binds an
 * anonymous data context that the XAML reads by member name, and it subscribes to change events on
 * the calculator and the mixture components. Input edits, a new mixture solid setting or an
 * invalidated result hide the outputs. ButtonCalculate_Click runs the calculator on a worker
 * thread behind a BusyWindow that can cancel it. When the run finishes, InitializeDataGrid and
 * PopulateGraph rebuild the outputs from the calculator's items.
 */
using Caliburn.Micro;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Series;
using ThermoFAST;
using ThermoFAST.Message;
using ThermoFAST.Mixture;
using ThermoFAST.Physical;
using ThermoFAST.PhaseProperties;
using ThermoFAST.Solid;
using ThermoFAST.Utility;
using ThermoFAST.WpfControls;
using Misc = ThermoFAST.Utility.Misc;
using Calculator = ThermoFAST.PhaseProperties.Calculator;
using UIElement = System.Windows.UIElement;

namespace ThermoFAST.WpfViews
{
    public partial class PhasePropertiesWindow : Window
    {
        /// <summary>
        /// Keyed by the text on each tab button, so TabButton_Click can pass a button's Content
        /// straight to SelectTab.
        /// </summary>
        private Dictionary<string, TabItem> tabLookup = new Dictionary<string, TabItem>();
        private Dictionary<string, Button> buttonLookup = new Dictionary<string, Button>();
        /// <summary>
        /// Kept between runs so a second Calculate click can focus the open progress window and so
        /// OnClosing can ask it to cancel.
        /// </summary>
        private BusyWindow busyWindow;
        /// <summary>
        /// Exists only while a calculation runs; it is created before the run and disposed and
        /// nulled in the finally block.
        /// </summary>
        private CancellationTokenSource cancellation;
        /// <summary>
        /// Blocks a second run, refuses window closing, and keeps input edits from clearing outputs
        /// while the worker is busy.
        /// </summary>
        private bool calculationRunning;
        private readonly TFCalculator controller;
        private readonly Calculator calculator;

        public PhasePropertiesWindow(TFCalculator controller)
        {
            this.controller = controller;
            calculator = controller.PhasePropertiesCalculator;
            // Refreshes the calculator's property list before the controls are created and bound
            // to it.
            calculator.RefreshProperties();
            InitializeComponent();
            // Shows the same 2 to 2000 point limits that ButtonCalculate_Click checks when it
            // commits the box.
            textBoxPoints.ToolTip = CurveLimits.PointCountError(2, "Number of points", 2000);
            // The XAML binds to these anonymous members by name, such as
            // solidCalculator.SolidFormationMinPressure and units.PressureUnit, so renaming one
            // silently breaks that binding.
            DataContext = new
            {
                controller,
                calculator,
                units = controller.UserUnits,
                pressureUnits = Unit.CustomPressureUnits,
                temperatureUnits = Unit.CustomTemperatureUnits,
                solidFormationPlotVariables = System.Enum.GetValues(typeof(SolidFormationPlotVariableType)),
                solidCalculator = controller.SolidCalculator
            };
            InitializeControls();
            // These handlers are detached in Window_Closed; both places must change together.
            calculator.PropertyChanged += Calculator_PropertyChanged;
            foreach (MixtureComponent component in controller.UserMixture.Items) 
                component.PropertyChanged += Component_PropertyChanged;
            // Reopening the window after a valid run shows the earlier results without
            // recalculating.
            if (calculator.OutputValid) RefreshOutputs();
            else HideOutputs();
        }

        private void InitializeControls()
        {
            // Collapses the real tab headers so the row of Options, Graph and Data buttons acts as
            // the tab strip.
            var noTabStyle = new Style();
            noTabStyle.Setters.Add(new Setter(VisibilityProperty, Visibility.Collapsed));
            tabControl.ItemContainerStyle = noTabStyle; 
            tabLookup.Add("Options", tabOptions);
            tabLookup.Add("Graph", tabGraph);
            tabLookup.Add("Data", tabData);
            buttonLookup.Add("Options", buttonOptions);
            buttonLookup.Add("Graph", buttonGraph);
            buttonLookup.Add("Data", buttonData);
            SelectTab("Options");
        }

        /// <summary>
        /// Hides outputs as soon as the calculator marks them invalid, and redraws both the grid
        /// and the graph when the user picks another property in either property combo box.
        /// </summary>
        private void Calculator_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(Calculator.OutputValid) && !calculator.OutputValid)
            {
                // Uses the dispatcher when the event is raised off the UI thread, because
                // HideOutputs touches controls.
                if (Dispatcher.CheckAccess()) HideOutputs();
                else Dispatcher.BeginInvoke((Action)HideOutputs);
                return;
            }
            if (e.PropertyName == nameof(Calculator.SelectedProperty)) RefreshOutputs();
        }

        /// <summary>
        /// A change to whether a component can form solid makes every calculator result stale, so
        /// the controller's outputs and this calculator's outputs are cleared.
        /// </summary>
        private void Component_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(MixtureComponent.CanFormSolid))
            {
                controller.InvalidateCalculatorOutputs();
                calculator.ClearOutputs();
            }
        }

        /// <summary>
        /// Rebuilds the grid first and the graph second from current outputs, and shows them only
        /// after both are built.
        /// </summary>
        private void RefreshOutputs()
        {
            if (!calculator.OutputValid)
            {
                HideOutputs();
                return;
            }
            InitializeDataGrid();
            PopulateGraph();
            ShowOutputs();
        }

        private void TabButton_Click(object sender, RoutedEventArgs e) => SelectTab(((Button)sender).Content.ToString());

        private void HideOutputs()
        {
            buttonCopy.IsEnabled = false;
            // Drops the plot model so a hidden chart keeps no series from an old run.
            plotView.Model = null;
            plotView.Visibility = Visibility.Collapsed;
            toggleExpander.Visibility = Visibility.Collapsed;
            dataGrid.Visibility = Visibility.Collapsed;
        }

        private void ShowOutputs()
        {
            buttonCopy.IsEnabled = true;
            plotView.Visibility = Visibility.Visible;
            toggleExpander.Visibility = Visibility.Visible;
            dataGrid.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Builds columns by hand: the first two headers are temperature and pressure, and header
        /// j+2 belongs to phase j. For example, phase 0 binds "Values[0]" under headers[2].
        /// ColumnNames must therefore hold PhaseNames.Length + 2 entries.
        /// </summary>
        private void InitializeDataGrid()
        {
            dataGrid.ItemsSource = calculator.Items;
            dataGrid.Columns.Clear();
            var headers = calculator.ColumnNames;
            // FindResource throws if the DoubleDisplayConverter resource cannot be found.
            var column = new DataGridTextColumn() { Header = headers[0], Binding = new Binding("Temperature") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") }, IsReadOnly = true };
            dataGrid.Columns.Add(column);
            column = new DataGridTextColumn() { Header = headers[1], Binding = new Binding("Pressure") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") }, IsReadOnly = true };
            dataGrid.Columns.Add(column);
            for (int j = 0; j < calculator.PhaseNames.Length; j++)
            {
                column = new DataGridTextColumn() { Header = headers[j + 2], Binding = new Binding($"{nameof(DataRow.Values)}[{j}]") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") }, IsReadOnly = true };
                dataGrid.Columns.Add(column);
            }
        }

        /// <summary>
        /// Public so other code can switch tabs; an unknown name throws before any button styling
        /// changes.
        /// </summary>
        public void SelectTab(string newTabName)
        {
            TabItem newTab = null;
            if (tabLookup.ContainsKey(newTabName)) newTab = tabLookup[newTabName];
            else throw new Exception($"Tab {newTabName} not found!");
            newTab.IsSelected = true;
            foreach (Button btn in buttonLookup.Values)
            {
                // Clears the local colours on every button so only the newly chosen one stays
                // highlighted.
                btn.ClearValue(BackgroundProperty);
                btn.ClearValue(ForegroundProperty);
            }
            buttonLookup[newTabName].Background = System.Windows.Media.Brushes.SteelBlue;
            buttonLookup[newTabName].Foreground = System.Windows.Media.Brushes.White;
            // Calculate shows only on the Options tab and Copy only on the Graph and Data tabs, so
            // Copy is never clicked from Options.
            if (newTabName == "Options")
            {
                buttonCalculate.Visibility = Visibility.Visible;
                buttonCopy.Visibility = Visibility.Collapsed;
            }
            else
            {
                buttonCalculate.Visibility = Visibility.Collapsed;
                buttonCopy.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Rejects a sweep whose plotted variable has equal minimum and maximum. For example,
        /// plotting by pressure with both limits at 10 shows a warning and returns false.
        /// </summary>
        private bool SelectedPlotRangeIsValid()
        {
            var plotByPressure = controller.SolidCalculator.SolidFormationPlotVariable == SolidFormationPlotVariableType.Pressure;
            bool sameRange = plotByPressure ?
                controller.SolidCalculator.SolidFormationMinPressure == controller.SolidCalculator.SolidFormationMaxPressure :
                controller.SolidCalculator.SolidFormationMinTemperature == controller.SolidCalculator.SolidFormationMaxTemperature;
            if (!sameRange) return true;
            var variable = plotByPressure ? "pressure" : "temperature";
            MessageBox.Show($"The minimum and maximum {variable} must be different when plotting with respect to {variable}.",
                "Invalid Plot Range", MessageBoxButton.OK, MessageBoxImage.Warning);
            return false;
        }

        private void ComboBoxPlotVariable_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Changing the plot variable only redraws the existing results with the other x
            // variable; it does not recalculate.
            if (IsLoaded && calculator.OutputValid && SelectedPlotRangeIsValid()) PopulateGraph();
        }

        private void ComboBoxPressureAxis_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The log choice only takes effect when plotting by pressure, as PopulateGraph shows.
            if (IsLoaded && calculator.OutputValid) PopulateGraph();
        }

        private async void ButtonCalculate_Click(object sender, RoutedEventArgs e)
        {
            // A second click during a run only brings the progress window forward.
            if (calculationRunning)
            {
                busyWindow?.Focus();
                return;
            }
            // A rejected point count marks outputs invalid, so stale results cannot stay on screen
            // next to the new input.
            if (!CurveInput.CommitPointCount(textBoxPoints, 2, "Number of points", 2000))
            {
                calculator.OutputValid = false;
                HideOutputs();
                return;
            }
            if (!SelectedPlotRangeIsValid()) return;
            calculator.RefreshProperties();
            if (busyWindow != null && busyWindow.IsLoaded) busyWindow.Close();
            cancellation = new CancellationTokenSource();
            calculationRunning = true;
            // Captured before the try so the finally block can re-enable the whole window even if
            // the run throws.
            var controls = (UIElement)Content;
            controls.IsEnabled = false;
            HideOutputs();
            calculator.ClearOutputs();
            try
            {
                busyWindow = new BusyWindow { Owner = this };
                // The cancel callback only signals the token; the calculator stops at its next
                // check, as the progress window's message says.
                busyWindow.EnableProgress(() => cancellation.Cancel(), "Phase Properties Progress", "Cancelling after the current flash…");
                busyWindow.Show();
                // The calculator runs on the thread pool; UpdateOutputData and all control updates
                // after the await run back on the UI thread.
                await Task.Run(() => calculator.Run(cancellation.Token, busyWindow.ReportProgress));
                calculator.UpdateOutputData();
                if (calculator.OutputValid)
                {
                    InitializeDataGrid();
                    PopulateGraph();
                    ShowOutputs();
                    SelectTab("Graph");
                }
                // Queued calculator messages are processed whether or not the run produced valid
                // output.
                Misc.ProcessMessages(controller.Messages);
            }
            catch (Exception)
            {
                calculator.ClearOutputs();
                HideOutputs();
                Misc.ProcessMessage(new DllError());
            }
            finally
            {
                // Cancellation takes priority in the final message: a cancelled run reads
                // "Calculation cancelled" even if OutputValid is true.
                if (busyWindow != null && busyWindow.IsLoaded) busyWindow.Complete(calculator.WasCancelled ? "Calculation cancelled" : calculator.OutputValid ? "Calculation finished" : "Calculation finished without results");
                calculationRunning = false;
                controls.IsEnabled = true;
                cancellation.Dispose();
                cancellation = null;
            }
        }

        /// <summary>
        /// While a run is active, closing is refused and cancellation is requested instead, so the
        /// user closes again after the worker stops.
        /// </summary>
        protected override void OnClosing(CancelEventArgs e)
        {
            if (calculationRunning)
            {
                busyWindow?.RequestCancellation();
                e.Cancel = true;
            }
            base.OnClosing(e);
        }

        private void ButtonCopy_Click(object sender, RoutedEventArgs e)
        {
            if (!calculator.OutputValid) return;
            // The graph tab copies a PNG bitmap of the current model; the data tab copies the
            // calculator's text form of its items.
            if (tabGraph.IsSelected)
            {
                if (plotView.Model != null)
                {
                    Clipboard.SetImage(new OxyPlot.Wpf.PngExporter().ExportToBitmap(plotView.Model));
                    Misc.ProcessMessage(new CopiedToClipboard());
                }
                else Misc.ProcessMessage(new NoDataToCopy());
            }
            else if (tabData.IsSelected)
            {
                if (calculator.Items.Count > 0)
                {
                    Clipboard.SetText(calculator.ToString());
                    Misc.ProcessMessage(new CopiedToClipboard());
                }
                else Misc.ProcessMessage(new NoDataToCopy());
            }
        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e) => this.Close();

        /// <summary>
        /// Detaches the handlers added in the constructor and gives focus back to the main window.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            calculator.PropertyChanged -= Calculator_PropertyChanged;
            foreach (MixtureComponent component in controller.UserMixture.Items)
                component.PropertyChanged -= Component_PropertyChanged;
            Application.Current.MainWindow?.Focus();
        }

        /// <summary>
        /// Public entry point for a units change elsewhere: the calculator converts its data, then
        /// the grid and graph are rebuilt in the new units.
        /// </summary>
        public void UpdateUnits()
        {
            calculator.UpdateUnits(controller.UserUnits);
            RefreshOutputs();
        }

        /// <summary>
        /// Builds a new PlotModel on every call and replaces the phase toggles, so no series or
        /// toggle from an earlier draw survives.
        /// </summary>
        private void PopulateGraph()
        {
            if (!calculator.OutputValid) return;
            var graph = new PlotModel();

            var plotByPressure = controller.SolidCalculator.SolidFormationPlotVariable == SolidFormationPlotVariableType.Pressure;
            // A logarithmic x axis is used only when plotting by pressure and the pressure axis
            // combo is at index 1, which is "Logarithmic"; every other case gets a linear axis.
            Axis axisX = !plotByPressure || comboBoxPressureAxis.SelectedIndex != 1
                ? (Axis)new LinearAxis()
                : new LogarithmicAxis();
            axisX.Position = AxisPosition.Bottom;
            axisX.Title = plotByPressure ?
            $"p / {controller.UserUnits.PressureUnit.ShortName}" :
            $"T / {controller.UserUnits.TemperatureUnit.ShortName}";
            axisX.TitleFontSize = 14;
            axisX.FontSize = 14;
            axisX.IsPanEnabled = false;
            graph.Axes.Add(axisX);

            var axisY = new LinearAxis()
            {
                Position = AxisPosition.Left,
                Title = calculator.PropertyLabel,
                TitleFontSize = 14,
                FontSize = 14,
                IsPanEnabled = false,
                Key = "PhasePropertyAxis"
            };
            graph.Axes.Add(axisY);

            // Here sameRange is true when the variable that is not plotted has different maximum
            // and minimum. For example, plotting by pressure with temperatures 300 and 350 makes
            // it true, and the chart gains a right axis and a dashed temperature line. If both
            // temperatures are 300, it is false, and the title states that fixed temperature
            // instead.
            bool sameRange = plotByPressure ?
                controller.SolidCalculator.SolidFormationMaxTemperature != controller.SolidCalculator.SolidFormationMinTemperature :
                controller.SolidCalculator.SolidFormationMaxPressure != controller.SolidCalculator.SolidFormationMinPressure;
            graph.Title = sameRange ?
                $"{calculator.SelectedProperty.Name} vs {(plotByPressure ? "Pressure" : "Temperature")}" :
                plotByPressure ?
                $"{calculator.SelectedProperty.Name} vs Pressure ({Validation.FormatDouble(controller.SolidCalculator.SolidFormationMinTemperature, "-")} {controller.UserUnits.TemperatureUnit})" :
                             $"{calculator.SelectedProperty.Name} vs Temperature ({Validation.FormatDouble(controller.SolidCalculator.SolidFormationMinPressure, "-")} {controller.UserUnits.PressureUnit})";
            if (sameRange)
            {
                var axisY2 = new LinearAxis()
                {
                    Position = AxisPosition.Right,
                    Key = "SecondaryAxis",
                    Title = plotByPressure ? $"T / {controller.UserUnits.TemperatureUnit.ShortName}" : $"p / {controller.UserUnits.PressureUnit.ShortName}",
                    TitleFontSize = 14,
                    FontSize = 14,
                    IsPanEnabled = false
                };
                graph.Axes.Add(axisY2);
            }
            togglePanel.Children.Clear();

            for (int j = 0; j < calculator.PhaseNames.Length; j++)
            {
                var propertySeries = new LineSeries()
                {
                    Title = calculator.PhaseNames[j],
                    Color = graph.DefaultColors[j % graph.DefaultColors.Count],
                    StrokeThickness = 2
                };
                foreach (DataRow item in calculator.Items)
                {
                    propertySeries.Points.Add(new DataPoint(plotByPressure ? item.Pressure : item.Temperature, item.Values[j]));
                }
                graph.Series.Add(propertySeries);
                // Each toggle's handlers capture their own series, so unchecking one hides only
                // that phase's line.
                var toggle = new MyToggleButton()
                {
                    Content = calculator.PhaseNames[j],
                    IsChecked = true,
                    Margin = new Thickness(2)
                };
                toggle.Checked += (s, e) =>
                {
                    propertySeries.IsVisible = true;
                    plotView.InvalidatePlot(true);
                };
                toggle.Unchecked += (s, e) =>
                {
                    propertySeries.IsVisible = false;
                    plotView.InvalidatePlot(true);
                };
                togglePanel.Children.Add(toggle);
            }
            if (sameRange)
            {
                // Plots the non-plotted variable against the same x values on the right axis;
                // despite the variable name, it holds pressure when plotting by temperature.
                var temperatureSeries = new LineSeries()
                {
                    YAxisKey = "SecondaryAxis",
                    Color = OxyColors.Gray,
                    LineStyle = LineStyle.Dash,
                    StrokeThickness = 1,
                    Title = plotByPressure ? "Temperature" : "Pressure"
                };
                foreach (DataRow item in calculator.Items)
                {
                    temperatureSeries.Points.Add(new DataPoint(
                        plotByPressure ? item.Pressure : item.Temperature,
                        plotByPressure ? item.Temperature : item.Pressure));
                }
                graph.Series.Add(temperatureSeries);
            }
            graph.IsLegendVisible = true;
            graph.LegendPlacement = LegendPlacement.Outside;
            graph.LegendPosition = LegendPosition.BottomCenter;
            graph.LegendOrientation = LegendOrientation.Horizontal;
            plotView.Model = graph;
            // Fits the bottom axis to the span of the plotted data after the model is given to the
            // view.
            axisX.Zoom(axisX.DataMinimum, axisX.DataMaximum);
        }
        private void Input_SourceUpdated(object sender, DataTransferEventArgs e)
        {
            // Any committed edit to the range or point inputs clears results, except while a run
            // is in progress.
            if (IsLoaded && !calculationRunning) calculator.ClearOutputs();
        }
    }
}
