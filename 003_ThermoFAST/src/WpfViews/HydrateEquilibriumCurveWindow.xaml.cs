/*
 * Collects a pressure range and a point count for the hydrate equilibrium curve calculator, runs
 * the calculation on a worker thread, and shows the result as a plot and a data grid. Three side
 * buttons act as the tab strip, while `SelectTab` keeps the selected tab, the highlighted button
 * and the Calculate/Copy buttons in step. A calculation run owns a `CancellationTokenSource` and a
 * progress window until its `finally` block ends. During that time the window's content is
 * disabled, repeat clicks only refocus the progress window, and closing is refused until the run
 * stops. Results feed both the plot, rebuilt by `Populate`, and the clipboard copy.
 */
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Series;
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ThermoFAST.HydrateEquilibriumCurve;
using ThermoFAST.Message;
using ThermoFAST.Physical;
using ThermoFAST.Utility;
using ThermoFAST.WpfControls;
using UIElement = System.Windows.UIElement;

namespace ThermoFAST.WpfViews
{
    public partial class HydrateEquilibriumCurveWindow
    {
        /// <summary>
        /// The calculator comes from the controller, so results and inputs outlive this window and
        /// are picked up again when it reopens.
        /// </summary>
        private readonly TFCalculator controller;
        private readonly HydrateEquilibriumCurve.Calculator calculator;
        /// <summary>
        /// Progress window of the latest run; it is reused to refocus or cancel while a run is
        /// active.
        /// </summary>
        private BusyWindow busyWindow;
        /// <summary>
        /// Non-null only between the start of a run and its `finally` block, which disposes it and
        /// clears the field.
        /// </summary>
        private CancellationTokenSource cancellation;
        /// <summary>
        /// Guards against starting a second run and makes `OnClosing` refuse to close.
        /// </summary>
        private bool calculationRunning;

        /// <summary>
        /// Maps the names "Options", "Graph" and "Data" to tab items; `buttonLookup` uses the same
        /// keys, so a name always selects a matching pair.
        /// </summary>
        private readonly Dictionary<string, TabItem> tabControlLookup = new Dictionary<string, TabItem>();
        private readonly Dictionary<string, HydrateEquilibriumCurveTabButton> buttonLookup =
            new Dictionary<string, HydrateEquilibriumCurveTabButton>();

        /// <summary>
        /// Key of the highlighted side button, kept so `SelectTab` can deselect it before
        /// highlighting the new one.
        /// </summary>
        private string currentButton;

        public HydrateEquilibriumCurveWindow(TFCalculator controller)
        {
            this.controller = controller;
            calculator = controller.HydrateEquilibriumCurveCalculator;

            InitializeComponent();

            // The tooltip uses the same bounds, 2 to 2000, as the check in
            // `ButtonCalculate_Click`, so the hint matches what is accepted.
            TextBoxMinPoints.ToolTip
                = CurveLimits.PointCountError(2,
                                              "Number of points",
                                              2000);

            // Set the default units to those been selected
            if (double.IsNaN(calculator.MinPressure))
                calculator.MinPressure = Quantity.AtmosphericPressure.ConvertTo(controller.UserUnits.PressureUnit);
            // The default range runs from atmospheric pressure to 20 MPa, both converted to the
            // user's pressure unit; with bar selected, the maximum becomes 200. The defaults fill
            // only inputs still unset, so earlier inputs are kept when the window reopens.
            if (double.IsNaN(calculator.MaxPressure))
                calculator.MaxPressure = Unit.Convert(20,
                                                      Unit.Megapascals,
                                                      controller.UserUnits.PressureUnit);
            if (calculator.MinPoints == 0)
                calculator.MinPoints = 40;

            // The anonymous object exposes the calculator to the text box bindings, so edits write
            // straight into `MinPressure`, `MaxPressure` and `MinPoints`.
            DataContext = new
                {
                    Controller = controller,
                    Calculator = calculator,
                    HydrateEquilibriumCurve = calculator.HydrateEquilibriumCurveDataTable,
                    UserUnits = controller.UserUnits,
                    PressureUnits = Unit.CustomPressureUnits
                };

            InitializeControls();
        }

        private void InitializeControls()
        {
            Style newTab = new Style();

            // Collapsing every tab item hides the built-in headers, leaving the side buttons as
            // the only way to switch tabs.
            newTab.Setters.Add(new Setter(UIElement.VisibilityProperty, Visibility.Collapsed));
            tabControl.ItemContainerStyle = newTab;

            // using a lookup table with default options tab highlighted and view set to default options view
            tabControlLookup.Add("Options", tabOptions);
            tabControlLookup.Add("Graph", tabGraph);
            tabControlLookup.Add("Data", tabData);

            buttonLookup.Add("Options", buttonOptions);
            buttonLookup.Add("Graph", buttonGraph);
            buttonLookup.Add("Data", buttonData);

            currentButton = "Options";
            SelectTab("Options");

            // The grid shows the calculator's table items directly, so previous results appear as
            // soon as the window opens.
            dataGridHydrateEquilibriumCurve.ItemsSource = controller.HydrateEquilibriumCurveCalculator.HydrateEquilibriumCurveDataTable.Items;

            // Earlier output is shown only when rows exist and the calculator still marks them
            // valid; otherwise the grid stays hidden until a run succeeds.
            if (dataGridHydrateEquilibriumCurve.Items.Count != 0 & controller.HydrateEquilibriumCurveCalculator.OutputValid)
            {
                Populate();
            }
            else
            {
                dataGridHydrateEquilibriumCurve.Visibility = Visibility.Hidden;
            }
        }

        private void Populate()
        {
            HydrateEquilibriumCurve.Calculator calc = controller.HydrateEquilibriumCurveCalculator;

            // Each call builds a new model, so unit changes and new data replace the old plot
            // entirely. Only the first palette colour is used, for the single series.
            PlotModel Model = new PlotModel
                {
                    DefaultColors = new List<OxyColor>
                        {
                            OxyColor.FromArgb(255, 55, 126, 184),
                            OxyColor.FromArgb(255, 228, 26, 28),
                            OxyColor.FromArgb(255, 77, 175, 74),
                            OxyColor.FromArgb(255, 152, 78, 163),
                            OxyColor.FromArgb(255, 255, 127, 0),
                            OxyColor.FromArgb(255, 255, 215, 0),
                            OxyColor.FromArgb(255, 166, 86, 40),
                            OxyColor.FromArgb(255, 247, 129, 191),
                            OxyColor.FromArgb(255, 153, 153, 153)
                        }
                };

            LinearAxis Ten = new LinearAxis
                {
                    Position = AxisPosition.Bottom,
                    Title = "T / " + controller.UserUnits.TemperatureUnit.ShortName,
                    TitleFontSize = 14,
                    FontSize = 14,
                    IsPanEnabled = false
                };

            Model.Axes.Add(Ten);

            LinearAxis PressureLin = new LinearAxis
                {
                    Position = AxisPosition.Left,
                    Title = "p / " + controller.UserUnits.PressureUnit.ShortName,
                    TitleFontSize = 14,
                    FontSize = 14,
                    IsPanEnabled = false
                };

            Model.Axes.Add(PressureLin);

            Model.Title = "Hydrate Equilibrium Curve";

            var HydrateEquilibriumCurveLine = new LineSeries
                {
                    Title = "Hydrate Equilibrium Curve",
                    StrokeThickness = 2,
                    Color = Model.DefaultColors[0]
                };

            // Each table row becomes one point, with temperature on x and pressure on y, in table
            // order; OxyPlot joins the points in that order.
            foreach (HydrateEquilibriumCurveData item in calc.HydrateEquilibriumCurveDataTable.Items)
            {
                HydrateEquilibriumCurveLine.Points.Add(new DataPoint(item.Temperature, item.Pressure));
            }

            Model.Series.Add(HydrateEquilibriumCurveLine);
            // The legend settings have no visible effect while the legend is hidden, because there
            // is only one series.
            Model.IsLegendVisible = false;
            Model.LegendPlacement = LegendPlacement.Outside;
            Model.LegendPosition = LegendPosition.BottomCenter;
            Model.LegendOrientation = LegendOrientation.Horizontal;
            Model.LegendFontSize = 14;
            plotViewHydrateEquilibriumCurve.Model = Model;
            // Fits the temperature axis to the data's minimum and maximum.
            Ten.Zoom(Ten.DataMinimum, Ten.DataMaximum);

            // show outputs, and enable Copy again
            UnhideOutputs();
        }

        /// <summary>
        /// Switches the visible tab by name and moves the button highlight. An unknown name throws,
        /// and reselecting the current tab does nothing.
        /// </summary>
        public void SelectTab(string newTabName)
        {
            // grab relevent tab
            TabItem newTab = null;
            if (tabControlLookup.ContainsKey(newTabName))
            {
                newTab = tabControlLookup[newTabName];
            }
            else
            {
                throw new Exception("Tab " + newTabName + " not found!");
            }

            // already selected exit
            if (newTab.IsSelected)
            {
                return;
            }

            newTab.IsSelected = true;

            // internals
            buttonLookup[currentButton].Deselect();
            buttonLookup[newTabName].Select();
            currentButton = newTabName;

            // Calculate is offered only on Options, and Copy only on Graph and Data.
            if (newTabName == "Options")
            {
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
        /// Runs after the worker finishes, on the UI thread: it shows the calculator messages,
        /// refreshes the output table, then either draws the result and jumps to Graph or hides the
        /// outputs.
        /// </summary>
        private void PlotHydrateEquilibriumCurve()
        {
            Misc.ProcessMessages(controller.Messages);
            controller.HydrateEquilibriumCurveCalculator.UpdateOutputData();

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
                SelectTab("Graph"); // show plot
            }
        }

        /// <summary>Sets the visibility of the calculate button.</summary>
        private void SetCalculateButtonVisibility()
        {
            // Toggles whether Calculate is enabled, not whether it is shown: any empty field among
            // the three disables it.
            if (TextBoxMaxP.Text != string.Empty && TextBoxMinP.Text != string.Empty && TextBoxMinPoints.Text != string.Empty)
            {
                buttonCalculate.IsEnabled = true;
            }
            else
            {
                buttonCalculate.IsEnabled = false;
            }
        }

        /// <summary>
        /// Rebuilds the plot so axis titles pick up the current units; nothing happens when there
        /// is no valid output.
        /// </summary>
        public void UpdateUnits()
        {
            if (calculator.OutputValid)
            {
                Populate();
            }
        }

        /// <summary>
        /// Also returns to Options, which shows Calculate again through `SelectTab`.
        /// </summary>
        public void HideOutputs()
        {
            plotViewHydrateEquilibriumCurve.Visibility = Visibility.Hidden;
            dataGridHydrateEquilibriumCurve.Visibility = Visibility.Hidden;

            buttonCopy.IsEnabled = false;
            SelectTab("Options");
        }

        public void UnhideOutputs()
        {
            plotViewHydrateEquilibriumCurve.Visibility = Visibility.Visible;
            dataGridHydrateEquilibriumCurve.Visibility = Visibility.Visible;

            buttonCopy.IsEnabled = true;
        }

        #region Event handlers

        /// <summary>Copies the plot, the data or the options to the clipboard depending on which tab is currently selected.</summary>
        private void ButtonCopy_Click(object sender, RoutedEventArgs e)
        {
            // cache calculator
            HydrateEquilibriumCurve.Calculator calc = controller.HydrateEquilibriumCurveCalculator;

            // The copied content depends on the selected tab: a PNG bitmap of the plot, the data
            // table as text, or the three inputs as tab-separated lines such as "Minimum Pressure
            // (unit)\tvalue".
            if (tabGraph.IsSelected)
            {
                if (plotViewHydrateEquilibriumCurve.Model != null)
                {
                    // ReSharper disable RedundantNameQualifier
                    System.Windows.Clipboard.SetImage(new OxyPlot.Wpf.PngExporter().ExportToBitmap(plotViewHydrateEquilibriumCurve.Model));
                    Misc.ProcessMessage(new CopiedToClipboard());
                }
                else
                {
                    Misc.ProcessMessage(new NoDataToCopy());
                }
            }
            else if (tabData.IsSelected)
            {
                if (calc.HydrateEquilibriumCurveDataTable.Items.Count > 0)
                {
                    System.Windows.Clipboard.SetText(calc.HydrateEquilibriumCurveDataTable.ToString());
                    Misc.ProcessMessage(new CopiedToClipboard());
                }
                else
                {
                    Misc.ProcessMessage(new NoDataToCopy());
                }
            }
            else if (tabOptions.IsSelected)
            {
                System.Windows.Clipboard.SetText(
                    $"Minimum Pressure ({controller.UserUnits.PressureUnit})\t{Validation.FormatDouble(controller.HydrateEquilibriumCurveCalculator.MinPressure, string.Empty)}\n" +
                    $"Maximum Pressure ({controller.UserUnits.PressureUnit})\t{Validation.FormatDouble(controller.HydrateEquilibriumCurveCalculator.MaxPressure, string.Empty)}\n" +
                    $"Minimum number of points\t{Validation.FormatDouble(controller.HydrateEquilibriumCurveCalculator.MinPoints, string.Empty)}");
                Misc.ProcessMessage(new CopiedToClipboard());
            }
            // The plot is rebuilt after every copy, whichever tab was used.
            Populate();
        }

        /// <summary> Return focus to the controller window</summary>
        /// <remarks>New window classes need to capture all events</remarks>
        private void Window_Closed(object sender, EventArgs e)
        {
            Application.Current.MainWindow?.Focus();
        }

        private void IntegerValidationTextBox(object sender, TextCompositionEventArgs e)
        {
            // Rejects any typed input that contains a character other than 0–9, so "-" or "."
            // never reach the point-count box through typing.
            Regex regex = new Regex("[^0-9]+");
            e.Handled = regex.IsMatch(e.Text);
        }

        /// <summary>Calculate the hydrate equilibrium curve.</summary>
        private async void ButtonCalculate_Click(object sender, RoutedEventArgs e)
        {
            // A second click during a run does not start another one; it only brings the progress
            // window forward.
            if (calculationRunning)
            {
                busyWindow?.Focus();
                return;
            }

            // When the point count fails the 2–2000 check, earlier results are marked invalid and
            // hidden, and no run starts.
            if (!CurveInput.CommitPointCount(TextBoxMinPoints,
                                             2,
                                             "Number of points",
                                             2000))
            {
                calculator.OutputValid = false;
                HideOutputs();
                return;
            }

            // Closes a progress window left open by a previous run before a new one is created.
            if (busyWindow != null && busyWindow.IsLoaded)
            {
                busyWindow.Close();
            }

            cancellation = new CancellationTokenSource();
            calculationRunning = true;
            // Disabling the whole content blocks input edits and tab changes while the worker
            // reads the calculator.
            UIElement controls = (UIElement)Content;
            controls.IsEnabled = false;

            // hide output plot and data and reset them if new inputs are bad
            HideOutputs();
            // Outputs are hidden and cleared first, so a cancelled or failed run never shows stale
            // results.
            calculator.ClearOutputs();

            try
            {
                busyWindow = new BusyWindow
                {
                    Owner = this
                };
                // The cancel callback only signals the token; the calculator stops at its next
                // check, which the message describes as after the current flash.
                busyWindow.EnableProgress(() => cancellation.Cancel(),
                                          "Hydrate Equilibrium Curve Progress",
                                          "Cancelling after the current flash…");
                busyWindow.Show();

                // The calculation runs on a pool thread; after the await, execution returns to the
                // UI thread, so `PlotHydrateEquilibriumCurve` can touch controls.
                await Task.Run(() => calculator.Run(cancellation.Token,
                                                    busyWindow.ReportProgress));
                PlotHydrateEquilibriumCurve();
            }
            catch (Exception)
            {
                // Any exception from the run or from plotting is reported as `DllError`, and the
                // outputs stay hidden.
                calculator.OutputValid = false;
                HideOutputs();
                Misc.ProcessMessage(new DllError());
            }
            finally
            {
                if (busyWindow != null && busyWindow.IsLoaded)
                {
                    // The final status is chosen in order: cancelled wins, then valid output as
                    // "finished", otherwise "finished without results".
                    busyWindow.Complete(calculator.WasCancelled
                                            ? "Calculation cancelled"
                                            : calculator.OutputValid
                                                ? "Calculation finished"
                                                : "Calculation finished without results");
                }

                calculationRunning = false;
                controls.IsEnabled = true;

                // Disposed and cleared only after the run has fully ended, so the token outlives
                // the worker's use of it.
                cancellation.Dispose();
                cancellation = null;
            }
        }

        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            // Closing during a run asks the progress window to cancel and keeps this window open;
            // the user must close it again once the run stops.
            if (calculationRunning)
            {
                busyWindow?.RequestCancellation();
                e.Cancel = true;
            }

            base.OnClosing(e);
        }

        /// <summary>
        /// Each input change rechecks whether all three fields are filled before Calculate is
        /// enabled.
        /// </summary>
        private void TextBoxMinP_OnTextChanged(object sender, TextChangedEventArgs e) => SetCalculateButtonVisibility();

        private void TextBoxMaxP_OnTextChanged(object sender, TextChangedEventArgs e) => SetCalculateButtonVisibility();

        private void TextBoxMinPoints_OnTextChanged(object sender, TextChangedEventArgs e) => SetCalculateButtonVisibility();

        private void ButtonClose_Click(object sender, RoutedEventArgs e) => Close();

        #endregion Event handlers
    }
}
