/*
 * Lets the user set ranges, a point count and units for a solid-solubility curve, then runs the
 * calculation on a background task and shows the result as an OxyPlot chart and a data grid. The
 * tab headers are hidden, so side buttons switch tabs through two lookup tables that share the
 * same keys. calculator.OutputValid decides whether outputs are shown: any input edit, a failed
 * run, or the calculator reporting invalid output hides them and returns to the Options tab. A
 * running calculation is guarded by calculationRunning and a per-run CancellationTokenSource, and
 * the window cannot close until that run ends.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Series;
using ThermoFAST.Physical;
using ThermoFAST.Solid;
using ThermoFAST.Utility;
using ThermoFAST.WpfControls;
using UIElement = System.Windows.UIElement;

namespace ThermoFAST.WpfViews
{

    public partial class SolubilityCurveWindow : Window
    {
        /// <summary>
        /// Maps a tab name to its TabItem; SelectTab also indexes buttonLookup with the same name,
        /// so both tables must hold identical keys.
        /// </summary>
        private readonly Dictionary<string, TabItem> tabControlLookup = new Dictionary<string, TabItem>();
        private readonly Dictionary<string, SolubilityCurveTabButton> buttonLookup = new Dictionary<string, SolubilityCurveTabButton>();
        private readonly TFCalculator controller;
        private readonly SolubilityCurve.Calculator calculator;
        /// <summary>
        /// Kept after a run finishes so the next Calculate click can close a busy window that is
        /// still open.
        /// </summary>
        private BusyWindow busyWindow;
        /// <summary>
        /// Created fresh for each run and disposed and set to null in the run's finally block.
        /// </summary>
        private System.Threading.CancellationTokenSource cancellation;
        /// <summary>
        /// Blocks a second run from starting and blocks closing the window while a run is in
        /// progress.
        /// </summary>
        private bool calculationRunning;
        /// <summary>
        /// Names the button that is highlighted now, so SelectTab can deselect it before selecting
        /// the new one.
        /// </summary>
        private string currentButton;

        /// <summary>
        /// The calculator is taken from the controller and outlives this window, so the
        /// PropertyChanged handler added here is removed in Window_Closed.
        /// </summary>
        public SolubilityCurveWindow(TFCalculator controller)
        {
            this.controller = controller;
            calculator = controller.SolubilityCurveCalculator;
            InitializeComponent();
            // Uses the same limits (1 to 2000) that CommitPointCount enforces in
            // ButtonCalculate_Click; change both together.
            textBoxPoints.ToolTip = CurveLimits.PointCountError(1, "Number of points", 2000);

            // Set data context //
            DataContext = new
            {
                controller,
                calculator,
                userMixture = controller.UserMixture,
                solubilityCurve = calculator.SolubilityCurveDataTable,
                units = controller.UserUnits,
                pressureUnits = Unit.CustomPressureUnits,
                temperatureUnits = Unit.CustomTemperatureUnits,
                compositionUnits = Unit.CustomCompositionUnits,
                solidFormationPlotVariables = System.Enum.GetValues(typeof(SolidFormationPlotVariableType)),
                solidCalculator = controller.SolidCalculator
            };

            // Runs after DataContext is set, because it may call Populate, which reads the bound
            // state.
            InitializeControls();
            calculator.PropertyChanged += Calculator_PropertyChanged;
        }

        /// <summary>
        /// Prepares the tab switching and shows results only if the calculator already holds valid
        /// output from an earlier run.
        /// </summary>
        private void InitializeControls()
        {
            // Hide the tab control headers //
            Style tabControlItemContainerStyle = new Style();
            // Collapsing every TabItem container hides the headers, so tabs change only through
            // SelectTab.
            tabControlItemContainerStyle.Setters.Add(new Setter(VisibilityProperty, Visibility.Collapsed));
            tabControl.ItemContainerStyle = tabControlItemContainerStyle;

            // Fill out look-up tables //
            tabControlLookup.Add("Options", tabOptions);
            tabControlLookup.Add("Graph", tabGraph);
            tabControlLookup.Add("Data", tabData);
            buttonLookup.Add("Options", buttonOptions);
            buttonLookup.Add("Graph", buttonGraph);
            buttonLookup.Add("Data", buttonData);
            // Must be set before SelectTab, which deselects buttonLookup[currentButton] and would
            // fail on a null key.
            currentButton = "Options";
            SelectTab("Options");

            // Fill out datagrids from data structures //
            dataGridSolubilityCurve.ItemsSource = calculator.SolubilityCurveDataTable.Items;

            // If there's data already, display it, else show options tab //
            if (dataGridSolubilityCurve.Items.Count > 0 && calculator.OutputValid)
            {
                // Both a non-empty table and valid output are required before earlier results are
                // redrawn.
                Populate();
            }
            else
            {
                // Also selects the Options tab, because HideOutputs calls SelectTab.
                HideOutputs();
            }
        }

        /// <summary>
        /// Builds a new PlotModel each time from the data table and the current units, so unit or
        /// plot-variable changes show up on the next call; on invalid output it hides the outputs
        /// instead.
        /// </summary>
        private void Populate()
        {
            if (!calculator.OutputValid)
            {
                HideOutputs();
                return;
            }

            // Solubility curve is plotted //
            PlotModel solubilityCurvePlot = new PlotModel
            {
                DefaultColors = new List<OxyColor>
                {
                    OxyColor.FromArgb(255, 55, 126, 184),   // Blue
                    OxyColor.FromArgb(255, 228, 26, 28),    // Red
                    OxyColor.FromArgb(255, 77, 175, 74),    // Green
                    OxyColor.FromArgb(255, 152, 78, 163),   // Purple
                    OxyColor.FromArgb(255, 255, 127, 0),    // Orange
                    OxyColor.FromArgb(255, 255, 215, 0),    // Yellow
                    OxyColor.FromArgb(255, 166, 86, 40),    // Brown
                    OxyColor.FromArgb(255, 247, 129, 191),  // Pink
                    OxyColor.FromArgb(255, 153, 153, 153),  // Gray
                }
            };

            // The x axis uses the chosen variable (pressure or temperature), and the solubility
            // goes on a logarithmic y axis.
            bool plotingPressure = controller.SolidCalculator.SolidFormationPlotVariable == SolidFormationPlotVariableType.Pressure;

            // X Axis
            LinearAxis xAxis = new LinearAxis
            {
                Position = AxisPosition.Bottom,
                Title = plotingPressure
                    ? "p / " + controller.UserUnits.PressureUnit.ShortName
                    : "T / " + controller.UserUnits.TemperatureUnit.ShortName,
                TitleFontSize = 14,
                FontSize = 14,
                IsPanEnabled = false,
            };

            solubilityCurvePlot.Axes.Add(xAxis);

            // Y Axis
            LogarithmicAxis yAxis = new LogarithmicAxis
            {
                Position = AxisPosition.Left,
                Title = "Predicted solid solubility / " + controller.UserUnits.CompositionUnit.ShortName,
                TitleFontSize = 14,
                FontSize = 14,
                IsPanEnabled = false,
            };

            solubilityCurvePlot.Axes.Add(yAxis);

            // Checks whether the other variable varies. For example, when plotting against
            // pressure with Tmin = Tmax = 300, hasRange is false: the title shows that fixed
            // temperature, and no secondary axis or series is added.
            bool hasRange = plotingPressure
                ? controller.SolidCalculator.SolidFormationMaxTemperature != controller.SolidCalculator.SolidFormationMinTemperature
                : controller.SolidCalculator.SolidFormationMaxPressure != controller.SolidCalculator.SolidFormationMinPressure;

            solubilityCurvePlot.Title = hasRange
                ? String.Format("{0} Solubility", controller.UserMixture.Solute)
                : plotingPressure
                    ? String.Format("{0} Solubility ({1} {2})", controller.UserMixture.Solute, Validation.FormatDouble(controller.SolidCalculator.SolidFormationMinTemperature, "-"), controller.UserUnits.TemperatureUnit)
                    : String.Format("{0} Solubility ({1} {2})", controller.UserMixture.Solute, Validation.FormatDouble(controller.SolidCalculator.SolidFormationMinPressure, "-"), controller.UserUnits.PressureUnit);

            // When the other variable varies along the curve, a right-hand axis shows it for each
            // point.
            if (hasRange)
            {
                // The key "SecondaryAxis" must match the YAxisKey of the dashed series below, or
                // that series will not attach to this axis.
                LinearAxis y2Axis = new LinearAxis
                {
                    Position = AxisPosition.Right,
                    Key = "SecondaryAxis",
                    Title = plotingPressure
                        ? "T / " + controller.UserUnits.TemperatureUnit.ShortName
                        : "p / " + controller.UserUnits.PressureUnit.ShortName,
                    TitleFontSize = 14,
                    FontSize = 14,
                    IsPanEnabled = false
                };

                solubilityCurvePlot.Axes.Add(y2Axis);
            }

            // Solubility curve series //
            LineSeries solubilityCurve = new LineSeries
            {
                Title = "Solubility Curve",
                StrokeThickness = 2,
                Color = solubilityCurvePlot.DefaultColors[0],
            };

            // Each row becomes one point: x is the row's pressure or temperature, depending on the
            // plot variable, and y is its solubility.
            foreach (var p in calculator.SolubilityCurveDataTable.Items)
            {
                solubilityCurve.Points.Add(new DataPoint(plotingPressure ? p.Pressure : p.Temperature, p.Solubility));
            }

            solubilityCurvePlot.Series.Add(solubilityCurve);

            // Solubility curve secondary series //
            if (hasRange)
            {
                // A dashed gray line on the secondary axis traces the other variable against the
                // same x values.
                LineSeries solubilityCurveSecondary = new LineSeries
                {
                    YAxisKey = "SecondaryAxis",
                    Color = OxyColors.Gray,
                    LineStyle = LineStyle.Dash,
                    StrokeThickness = 1,
                    Title = plotingPressure ? "Temperature" : "Pressure"
                };

                foreach (var p in calculator.SolubilityCurveDataTable.Items)
                {
                    solubilityCurveSecondary.Points.Add(new DataPoint(plotingPressure ? p.Pressure : p.Temperature, plotingPressure ? p.Temperature : p.Pressure));
                }

                solubilityCurvePlot.Series.Add(solubilityCurveSecondary);
            }

            // The legend appears only when there are two series to tell apart.
            solubilityCurvePlot.IsLegendVisible = hasRange;
            solubilityCurvePlot.LegendPlacement = LegendPlacement.Outside;
            solubilityCurvePlot.LegendPosition = LegendPosition.BottomCenter;
            solubilityCurvePlot.LegendOrientation = LegendOrientation.Horizontal;
            solubilityCurvePlot.LegendFontSize = 14;

            plotViewSolubilityCurve.Model = solubilityCurvePlot;

            // Fits the x axis to the data's minimum and maximum so the view spans exactly the
            // computed points.
            xAxis.Zoom(xAxis.DataMinimum, xAxis.DataMaximum);

            UnhideOutputs();
        }

        /// <summary>
        /// Throws for an unknown tab name. If the tab is already selected it returns at once,
        /// leaving the buttons and the Calculate/Copy visibility as they are.
        /// </summary>
        public void SelectTab(string newTabName)
        {
            // First fetch the tab //
            TabItem newTab = null;
            if (tabControlLookup.ContainsKey(newTabName))
            {
                newTab = tabControlLookup[newTabName];
            }
            else
            {
                throw new Exception("Tab " + newTabName + " not found!");
            }

            if (newTab.IsSelected)
                return;

            // Select the tab //
            newTab.IsSelected = true;

            // Update button //
            buttonLookup[currentButton].Deselect();
            buttonLookup[newTabName].Select();
            currentButton = newTabName;

            // Update visible controls //
            if (newTabName == "Options")
            {
                // Calculate appears only on Options and Copy only on Graph or Data; Hidden keeps
                // their layout space.
                buttonCalculate.Visibility = Visibility.Visible;
                buttonCopy.Visibility = Visibility.Hidden;
            }
            else
            {
                buttonCalculate.Visibility = Visibility.Hidden;
                buttonCopy.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Runs on the UI thread after the background run. It first flushes the controller's queued
        /// messages, then has the calculator update its output data, and switches to Graph only if
        /// the output is valid.
        /// </summary>
        private void PlotSolubilityCurve()
        {
            ThermoFAST.Utility.Misc.ProcessMessages(controller.Messages);
            calculator.UpdateOutputData();

            if (calculator.OutputValid)
            {
                Populate();
            }
            else
            {
                HideOutputs();
            }

            if (calculator.OutputValid)
            {
                SelectTab("Graph");
            }
        }

        /// <summary>
        /// Converts the table to the new units and redraws only when valid output exists;
        /// otherwise the outputs are already hidden.
        /// </summary>
        public void UpdateUnits()
        {
            calculator.UpdateUnits(controller.UserUnits);
            if (calculator.OutputValid)
            {
                Populate();
            }
        }

        /// <summary>
        /// Also returns to the Options tab, which makes Calculate visible again, so every path that
        /// invalidates results brings the user back to the inputs.
        /// </summary>
        public void HideOutputs()
        {
            plotViewSolubilityCurve.Visibility = Visibility.Hidden;
            dataGridSolubilityCurve.Visibility = Visibility.Hidden;
            buttonCopy.IsEnabled = false;
            SelectTab("Options");
        }

        public void UnhideOutputs()
        {
            plotViewSolubilityCurve.Visibility = Visibility.Visible;
            dataGridSolubilityCurve.Visibility = Visibility.Visible;
            buttonCopy.IsEnabled = true;
        }

        /// <summary>
        /// Reacts only when OutputValid becomes false. The event can be raised from the background
        /// task, so off the UI thread the hide is queued to the dispatcher.
        /// </summary>
        private void Calculator_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName != nameof(SolubilityCurve.Calculator.OutputValid) || calculator.OutputValid)
                return;

            if (Dispatcher.CheckAccess())
            {
                HideOutputs();
                return;
            }

            Dispatcher.BeginInvoke((Action)(() =>
            {
                // The value is checked again because it may have become true by the time the
                // queued call runs.
                if (!calculator.OutputValid)
                {
                    HideOutputs();
                }
            }));
        }

        /// <summary>
        /// Checks the plotted variable's own range, unlike hasRange in Populate, which checks the
        /// other variable. For example, plotting temperature with Tmin = Tmax shows a warning
        /// saying the minimum and maximum temperature must differ, and returns false.
        /// </summary>
        private bool SelectedPlotRangeIsValid()
        {
            bool plotingPressure = controller.SolidCalculator.SolidFormationPlotVariable == SolidFormationPlotVariableType.Pressure;
            bool hasRange = plotingPressure
                ? controller.SolidCalculator.SolidFormationMinPressure != controller.SolidCalculator.SolidFormationMaxPressure
                : controller.SolidCalculator.SolidFormationMinTemperature != controller.SolidCalculator.SolidFormationMaxTemperature;

            if (hasRange)
                return true;

            string variableName = plotingPressure ? "pressure" : "temperature";

            MessageBox.Show(
                "The minimum and maximum " + variableName + " must be different when plotting with respect to " + variableName + ".",
                "Invalid Plot Range",
                MessageBoxButton.OK,
                MessageBoxImage.Warning);

            return false;
        }

        private void ComboBoxPlotVariable_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // IsLoaded skips selection changes raised while bindings are set up. With an invalid
            // range, the warning appears and the previous plot stays.
            if (IsLoaded && calculator.OutputValid && SelectedPlotRangeIsValid())
            {
                Populate();
            }
        }

        /// <summary>
        /// While a run is in progress, a second click only brings the busy window forward.
        /// </summary>
        private async void ButtonCalculate_Click(object sender, RoutedEventArgs e)
        {
            if (calculationRunning)
            {
                busyWindow?.Focus();
                return;
            }

            // Refuse an out-of-range number of points up front, before the
            // busy window opens.
            if (!CurveInput.CommitPointCount(textBoxPoints, 1, "Number of points", 2000))
            {
                // Marks the output invalid so stale results are not shown again for the rejected
                // input.
                calculator.OutputValid = false;
                HideOutputs();
                return;
            }

            if (!SelectedPlotRangeIsValid())
                return;

            // Closes the busy window left open by the previous run before a new one is made.
            if (busyWindow != null && busyWindow.IsLoaded)
            {
                busyWindow.Close();
            }

            cancellation = new System.Threading.CancellationTokenSource();
            calculationRunning = true;
            // Declared outside try so the finally block can re-enable the window's whole content.
            UIElement controls = (UIElement)Content;
            controls.IsEnabled = false;
            HideOutputs();
            // Outputs are hidden and cleared before the run, so a cancelled or failed run never
            // shows the old curve.
            calculator.ClearOutputs();

            try
            {
                busyWindow = new BusyWindow { Owner = this };
                // The cancel callback only signals the token; the calculator stops at its next
                // check, as the status text says.
                busyWindow.EnableProgress(
                    () => cancellation.Cancel(),
                    "Solubility Curve Progress",
                    "Cancelling after the current flash…");
                busyWindow.Show();

                // The calculation runs on the thread pool and reports progress through the busy
                // window. The await resumes on the UI thread, so PlotSolubilityCurve can touch the
                // controls.
                await System.Threading.Tasks.Task.Run(
                    () => calculator.Run(cancellation.Token, busyWindow.ReportProgress));

                PlotSolubilityCurve();
            }
            catch (Exception)
            {
                // Any exception from the run or from plotting leaves outputs hidden and shows a
                // DLL error message.
                calculator.OutputValid = false;
                HideOutputs();
                Misc.ProcessMessage(new Message.DllError());
            }
            finally
            {
                if (busyWindow != null && busyWindow.IsLoaded)
                {
                    // Shows the final status in the busy window if it is still open: cancelled
                    // takes precedence over finished, and finished is split by whether valid
                    // output exists.
                    busyWindow.Complete(calculator.WasCancelled
                        ? "Calculation cancelled"
                        : calculator.OutputValid
                            ? "Calculation finished"
                            : "Calculation finished without results");
                }

                // Resetting these here allows the next run and allows the window to close,
                // whatever the outcome.
                calculationRunning = false;
                controls.IsEnabled = true;
                cancellation.Dispose();
                cancellation = null;
            }
        }

        /// <summary>
        /// While a run is in progress, closing is refused and cancellation is requested through the
        /// busy window; the user must close again after the run ends.
        /// </summary>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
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
            // The Graph tab copies the plot as a PNG bitmap; the Data tab copies the table's text
            // form.
            if (tabGraph.IsSelected)
            {
                if (plotViewSolubilityCurve.Model != null)
                {
                    // Export to PNG //
                    BitmapSource clipboardImage = new OxyPlot.Wpf.PngExporter().ExportToBitmap(plotViewSolubilityCurve.Model);

                    // Copy to clipboard //
                    Clipboard.SetImage(clipboardImage);
                    Misc.ProcessMessage(new Message.CopiedToClipboard());
                }
                else
                {
                    Misc.ProcessMessage(new Message.NoDataToCopy());
                }
            }
            else if (tabData.IsSelected)
            {
                if (calculator.SolubilityCurveDataTable.Items.Count > 0)
                {
                    Clipboard.SetText(calculator.SolubilityCurveDataTable.ToString());
                    Misc.ProcessMessage(new Message.CopiedToClipboard());
                }
                else
                {
                    Misc.ProcessMessage(new Message.NoDataToCopy());
                }
            }

            // Redraws the chart from the current data after every copy; with invalid output this
            // hides the outputs instead.
            Populate();
        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Removing the handler stops the longer-lived calculator from keeping this window
            // alive or calling HideOutputs on a closed window.
            calculator.PropertyChanged -= Calculator_PropertyChanged;
            Application.Current.MainWindow?.Focus();
        }

        /// <summary>
        /// Any edit to a range limit invalidates and hides the outputs, since they no longer match
        /// the inputs; IsLoaded ignores text set while the window loads.
        /// </summary>
        private void TextBoxPMin_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (IsLoaded)
            {
                calculator.OutputValid = false;
                HideOutputs();
            }
        }

        private void TextBoxPMax_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (IsLoaded)
            {
                calculator.OutputValid = false;
                HideOutputs();
            }
        }

        private void TextBoxTMin_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (IsLoaded)
            {
                calculator.OutputValid = false;
                HideOutputs();
            }
        }

        private void TextBoxTMax_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (IsLoaded)
            {
                calculator.OutputValid = false;
                HideOutputs();
            }
        }

        /// <summary>
        /// The point count is read only when Calculate is clicked, but editing it still hides the
        /// outputs it no longer matches.
        /// </summary>
        private void TextBoxPoints_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (IsLoaded)
            {
                calculator.OutputValid = false;
                HideOutputs();
            }
        }

        private void ButtonSolidComponentsAll_Click(object sender, RoutedEventArgs e)
        {
            // Turns on solid formation for every component of the user mixture; unlike range
            // edits, this does not hide current outputs.
            controller.UserMixture.ToggleSolidFormation(true);
        }

        private void ButtonSolidComponentsNone_Click(object sender, RoutedEventArgs e)
        {
            controller.UserMixture.ToggleSolidFormation(false);
        }
    }

}
