/*
 * Estimates the freezing propensity of each solid-forming component over a pressure or temperature
 * range, then shows the results as a graph or a table. The constructor binds the options inputs to
 * the controller's solid calculator through an anonymous DataContext, and side buttons switch
 * between tabs whose own headers are hidden. Calculate checks the point count, the plotted range
 * and that some component can form solid. It then runs the calculator on a background task with a
 * cancellable progress window and, if the output is valid, rebuilds the data grid and the plot
 * from FreezingPropensityDataTable. Editing any input hides the results, and closing the window
 * during a run becomes a cancel request.
 */
using OxyPlot;
using OxyPlot.Axes;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media.Imaging;
using ThermoFAST.FreezingPropensity;
using ThermoFAST.Mixture;
using ThermoFAST.Physical;
using ThermoFAST.Solid;
using ThermoFAST.WpfControls;
using ThermoFAST.Utility;
using UIElement = System.Windows.UIElement;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Interaction logic for FreezingPropensityWindow.xaml
    /// </summary>
    public partial class FreezingPropensityWindow : Window
    {
        #region Private Fields

        /// <summary>
        /// Both lookups use the same keys ("Options", "Graph", "Data") and SelectTab indexes both,
        /// so a key added to one must also be added to the other.
        /// </summary>
        private readonly Dictionary<string, TabItem> tabLookup = [];
        private readonly Dictionary<string, FreezingPropensityTabButton> buttonLookup = [];
        /// <summary>
        /// Progress window of the current or most recent run; it is kept so a second Calculate
        /// click can focus it and OnClosing can ask it to cancel.
        /// </summary>
        private BusyWindow? busyWindow;
        /// <summary>
        /// Created for each run and disposed and set to null in the finally block, so it is
        /// non-null only while a run is in progress.
        /// </summary>
        private CancellationTokenSource? cancellation;
        /// <summary>
        /// Set for the whole run; it blocks a second run and turns a close request into a cancel
        /// request.
        /// </summary>
        private bool calculationRunning = false;
        private readonly TFCalculator controller;
        private readonly FreezingPropensity.Calculator calculator;
        /// <summary>
        /// Name of the highlighted side button; InitializeControls assigns it before the first
        /// SelectTab call needs it.
        /// </summary>
        private string currentButton;

        #endregion Private Fields

        #region Public Constructors

        /// <summary>
        /// Creates the Freezing Propensity window.
        /// </summary>
        /// <param name="controller">Reference to <see cref="TFCalculator"/> controller.</param>
        public FreezingPropensityWindow(TFCalculator controller)
        {
            this.controller = controller;
            this.calculator = controller.FreezingPropensityCalculator;

            InitializeComponent();
            // The tooltip gives the same limits (1 to 2000 points) that CommitPointCount enforces
            // in ButtonCalculate_Click.
            textBoxPoints.ToolTip = CurveLimits.PointCountError(1, "Number of points", 2000);
            // XAML bindings use these exact member names
            // (solidCalculator.SolidFormationMinPressure, units.PressureUnit, pressureUnits and
            // others), so renaming a member here silently breaks the matching binding.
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
            // Must follow InitializeComponent because it uses named elements; HideOutputs keeps
            // the graph and grid empty-looking until the first valid run.
            InitializeControls();
            HideOutputs();
        }
        #endregion Public Constructors

        #region Private Methods

        // Initialize controls
        private void InitializeControls()
        {
            // Display only the selected tab
            Style itemContainerStyle = new();
            // Collapsing every TabItem container hides the TabControl's own header strip, and the
            // side buttons take its place.
            itemContainerStyle.Setters.Add(new Setter(UIElement.VisibilityProperty, Visibility.Collapsed));
            tabControl.ItemContainerStyle = itemContainerStyle;

            tabLookup.Add("Options", tabOptions);
            tabLookup.Add("Graph", tabGraph);
            tabLookup.Add("Data", tabData);
            buttonLookup.Add("Options", buttonOptions);
            buttonLookup.Add("Graph", buttonGraph);
            buttonLookup.Add("Data", buttonData);
            // Set before SelectTab so that its Deselect call has an existing entry to look up.
            currentButton = "Options";
            SelectTab("Options");

            buttonInfo.MessageTitle = "Freezing Propensity";
            buttonInfo.ImageResourcePath = "/Resources/Images/Math/desc_freezing_propensity.png";
        }

        // Hide outputs
        private void HideOutputs()
        {
            // Hidden rather than Collapsed, so the layout keeps its space while there are no
            // results.
            plotView.Visibility = Visibility.Hidden;
            toggleExpander.Visibility = Visibility.Hidden;   
            dataGrid.Visibility = Visibility.Hidden;
        }

        // Show outputs
        private void ShowOutputs()
        {
            plotView.Visibility = Visibility.Visible;
            toggleExpander.Visibility = Visibility.Visible;
            dataGrid.Visibility = Visibility.Visible;
        }

        // Initialize the output data grid
        private void InitializeDataGrid()
        {
            // Columns are rebuilt on every call because the component count and the unit-bearing
            // headers can change between runs and after UpdateUnits.
            dataGrid.ItemsSource = calculator.FreezingPropensityDataTable.Items;

            dataGrid.Columns.Clear();
            // Expected layout is temperature, pressure, then one name per component, so there must
            // be ComponentCount + 2 names; with 3 components, headers 2 to 4 go with
            // Propensities[0] to [2].
            string[] columns = calculator.FreezingPropensityDataTable.ColumnNames;

            DataGridTextColumn column = new()
            {
                Header = columns[0],
                Binding = new Binding("Temperature") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") },
                IsReadOnly = true
            };
            dataGrid.Columns.Add(column);

            column = new()
            {
                Header = columns[1],
                Binding = new Binding("Pressure") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") },             
                IsReadOnly = true
            };
            dataGrid.Columns.Add(column);

            for (int i = 0; i < calculator.FreezingPropensityDataTable.ComponentCount; i++)
            {
                column = new()
                {
                    Header = columns[i + 2],
                    Binding = new Binding($"{nameof(FreezingPropensityRow.Propensities)}[{i}]") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") },
                    IsReadOnly = true
                };
                dataGrid.Columns.Add(column);
            }
        }

        /// <summary>        
        /// Select the tab to display.
        /// </summary>
        /// <param name="newTabName">String representing the name of the tab to select.</param>        
        public void SelectTab(string newTabName)
        {
            TabItem? newTab = null;
            // An unknown tab name is treated as a programming error and throws instead of being
            // ignored.
            if (tabLookup.ContainsKey(newTabName))
            {
                newTab = tabLookup[newTabName];
            }
            else
            {
                throw new Exception($"Tab {newTabName} not found!");
            }

            // Selecting the tab that is already shown does nothing, which leaves the button
            // highlight unchanged.
            if (!newTab.IsSelected)
            {
                newTab.IsSelected = true;
                buttonLookup[currentButton].Deselect();
                buttonLookup[newTabName].Select();
                currentButton = newTabName;

                // Calculate and Copy share one grid cell in the XAML, so exactly one of them is
                // visible: Calculate on Options, Copy on Graph and Data.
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
        }

        /// <summary>
        /// Only the plotted variable needs a range; the other variable may have equal bounds, and
        /// PopulateGraph then treats it as a fixed value shown in the title.
        /// </summary>
        private bool SelectedPlotRangeIsValid()
        {
            bool plotVsPressure = controller.SolidCalculator.SolidFormationPlotVariable == SolidFormationPlotVariableType.Pressure;
            bool invalid = plotVsPressure
                ? controller.SolidCalculator.SolidFormationMinPressure == controller.SolidCalculator.SolidFormationMaxPressure
                : controller.SolidCalculator.SolidFormationMinTemperature == controller.SolidCalculator.SolidFormationMaxTemperature;
            if (!invalid)
            {
                return true;
            }

            string variableName = plotVsPressure ? "pressure" : "temperature";
            _ = MessageBox.Show($"The minimum and maximum {variableName} must be different when plotting with respect to {variableName}.", "Invalid Plot Range", MessageBoxButton.OK, MessageBoxImage.Warning);
            return false;
        }

        /// <summary>
        /// Redraws the existing results against the newly chosen variable without recalculating,
        /// since every row holds both temperature and pressure; nothing happens before the window
        /// has loaded.
        /// </summary>
        private void ComboBoxPlotVariable_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (IsLoaded && calculator.OutputValid && SelectedPlotRangeIsValid())
            {
                PopulateGraph();
            }
        }

        /// <summary>
        /// An async void handler: the checks run first, then the calculation runs off the UI
        /// thread, and the code after the await resumes on the UI thread to build the outputs.
        /// </summary>
        private async void ButtonCalculate_Click(object sender, RoutedEventArgs e)
        {
            // A click during a run only brings the progress window forward.
            if (calculationRunning)
            {
                busyWindow?.Focus();
                return;
            }

            // A bad point count invalidates and hides the previous results, while the later checks
            // return and leave them as they are.
            if (!CurveInput.CommitPointCount(textBoxPoints, 1, "Number of points", 2000))
            {
                calculator.OutputValid = false;
                HideOutputs();
                return;
            }

            if (!SelectedPlotRangeIsValid())
            {
                return;
            }

            // At least one mixture component must have CanFormSolid set, or there would be nothing
            // to compute.
            if (!controller.UserMixture.Items.Any(c => c.CanFormSolid))
            {
                _ = MessageBox.Show("Mixture contains no solid-forming components.", "Freezing Propensity", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }

            // Closes a progress window still open from an earlier run before a new one is made.
            if (busyWindow is not null && busyWindow.IsLoaded)
            {
                busyWindow.Close();
            }
            cancellation = new CancellationTokenSource();
            calculationRunning = true;
            // Disables the window's whole content so the inputs cannot change during the run; the
            // finally block enables it again.
            UIElement controls = (UIElement)Content;
            controls.IsEnabled = false;
            HideOutputs();
            // Clears old results first so that a failed run cannot leave stale data behind.
            calculator.ClearOutputs();
            try
            {
                busyWindow = new BusyWindow { Owner = this };
                // The cancel callback only signals the token, so the calculator stops at its own
                // next check, not at once.
                busyWindow.EnableProgress(() => cancellation.Cancel(), "Freezing Propensity Progress", "Cancelling after the current flash…");
                busyWindow.Show();
                // ReportProgress is passed as the progress callback, and the token lets Cancel end
                // the run early.
                await Task.Run(() => calculator.Run(cancellation.Token, busyWindow.ReportProgress));
                calculator.UpdateOutputData();
                // Only valid output fills the grid and graph and switches to Graph; otherwise the
                // Options tab stays shown.
                if (calculator.OutputValid)
                {
                    InitializeDataGrid();
                    PopulateGraph();
                    ShowOutputs();
                    SelectTab("Graph");
                }
                Misc.ProcessMessages(controller.Messages);
            }
            catch (Exception)
            {
                calculator.OutputValid = false;
                HideOutputs();
                Misc.ProcessMessage(new Message.DllError());
            }
            finally
            {
                // The user may already have closed the progress window. The status gives a
                // cancelled run priority over valid or empty output.
                if (busyWindow is not null && busyWindow.IsLoaded)
                {
                    busyWindow.Complete(calculator.WasCancelled ? "Calculation cancelled" :
                        calculator.OutputValid ? "Calculation finished" : "Calculation finished without results");
                }
                calculationRunning = false;
                controls.IsEnabled = true;

                cancellation.Dispose();
                cancellation = null;
            }
        }

        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            // Closing during a run is refused and turns into a cancel request; the window can be
            // closed after the run ends.
            if (calculationRunning)
            {
                busyWindow?.RequestCancellation();
                e.Cancel = true;
            }

            base.OnClosing(e);
        }

        private void ButtonCopy_Click(object sender, RoutedEventArgs e)
        {
            // Copies whichever output tab is shown; on Options the Copy button is hidden, so
            // neither branch applies.
            if (tabGraph.IsSelected)
            {
                if (plotView.Model is not null)
                {
                    // Renders the current plot model, including hidden series state, to a bitmap
                    // for the clipboard.
                    OxyPlot.Wpf.PngExporter exporter = new();
                    BitmapSource image = exporter.ExportToBitmap(plotView.Model);
                    Clipboard.SetImage(image);
                    Misc.ProcessMessage(new Message.CopiedToClipboard());
                }
                else
                {
                    Misc.ProcessMessage(new Message.NoDataToCopy());
                }
            }

            else if (tabData.IsSelected)
            {
                if (calculator.FreezingPropensityDataTable.Items.Count > 0)
                {
                    // The table's ToString supplies the clipboard text.
                    Clipboard.SetText(calculator.FreezingPropensityDataTable.ToString());
                    Misc.ProcessMessage(new Message.CopiedToClipboard());
                }
                else
                {
                    Misc.ProcessMessage(new Message.NoDataToCopy());
                }
            }
        }

        private void ButtonSolidComponentsAll_Click(object sender, RoutedEventArgs e)
        {
            // All and None set the solid flag on every mixture component, and the components grid,
            // bound to the same items, shows the change.
            controller.UserMixture.ToggleSolidFormation(true);
        }

        private void ButtonSolidComponentsNone_Click(object sender, RoutedEventArgs e)
        {
            controller.UserMixture.ToggleSolidFormation(false);
        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Returns focus to the main window once this window has closed.
            Application.Current.MainWindow?.Focus();
        }

        /// <summary>
        /// Update any tooltips and graph axis titles. Will be called when the user presses OK in their preferences page.
        /// </summary>
        public void UpdateUnits()
        {
            // The calculator applies the new units first, then the grid and graph are rebuilt so
            // that headers and axis titles match; PopulateGraph does nothing without valid output.
            calculator.UpdateUnits(controller.UserUnits);
            InitializeDataGrid();
            PopulateGraph();
        }

        // Populate the PlotModel
        private void PopulateGraph()
        {
            // Without valid output the plot view keeps whatever model it already had.
            if (!calculator.OutputValid)
            {
                return;
            }

            PlotModel plotModel = new();
            bool varyPressure = controller.SolidCalculator.SolidFormationPlotVariable == SolidFormationPlotVariableType.Pressure;

            // X-axis
            LinearAxis xAxis = new()
            {
                Position = AxisPosition.Bottom,
                Title = varyPressure ? "p / " + controller.UserUnits.PressureUnit.ShortName : "T / " + controller.UserUnits.TemperatureUnit.ShortName,
                TitleFontSize = 14,
                FontSize = 14,
                IsPanEnabled = false
            };
            plotModel.Axes.Add(xAxis);

            // Y-axis
            LinearAxis yAxis = new()
            {
                Position = AxisPosition.Left,
                Title = "Freezing Propensity",
                TitleFontSize = 14,
                FontSize = 14,
                IsPanEnabled = false,
                Key = "FreezingPropensityAxis"
            };
            plotModel.Axes.Add(yAxis);

            // Boundary axis without tick labels
            LinearAxis yDomainAxis = new()
            {
                Position = AxisPosition.Bottom,
                PositionAtZeroCrossing = true,
                IsPanEnabled = false,
                IsZoomEnabled = false,
                MajorTickSize = 0,
                MinorTickSize = 0,
                TickStyle = TickStyle.None,
                LabelFormatter = value => string.Empty,
                AxislineColor = OxyColors.Gray,
                AxislineStyle = LineStyle.Solid,
                AxislineThickness = 1,
                MajorGridlineStyle = LineStyle.None,
                MinorGridlineStyle = LineStyle.None,
                StartPosition = 0,
                EndPosition = 1,
            };
            // A second bottom axis placed where the vertical axis crosses zero; it has no ticks,
            // labels or gridlines and draws only a gray reference line.
            plotModel.Axes.Add(yDomainAxis);

            // True when the variable that is not plotted has a range. For example, when plotting
            // against pressure with temperature going from 250 to 300, a secondary temperature
            // axis is added; if both bounds are 250, the title ends with "(250 …)" instead.
            bool varyVariable = varyPressure ? controller.SolidCalculator.SolidFormationMaxTemperature != controller.SolidCalculator.SolidFormationMinTemperature :
                controller.SolidCalculator.SolidFormationMaxPressure != controller.SolidCalculator.SolidFormationMinPressure;

            plotModel.Title = varyVariable ? "Freezing Propensity vs " + (varyPressure ? "Pressure" : "Temperature") : varyPressure ?
                $"Freezing Propensity vs Pressure ({Validation.FormatDouble(controller.SolidCalculator.SolidFormationMinTemperature, "-")} {controller.UserUnits.TemperatureUnit})" :
                $"Freezing Propensity vs Temperature ({Validation.FormatDouble(controller.SolidCalculator.SolidFormationMinPressure, "-")} {controller.UserUnits.PressureUnit})";

            if (varyVariable)
            {
                // Secondary y-axis
                LinearAxis zAxis = new()
                {
                    Position = AxisPosition.Right,
                    Key = "SecondaryAxis",
                    Title = varyPressure ? "T / " + controller.UserUnits.TemperatureUnit.ShortName : "p / " + controller.UserUnits.PressureUnit.ShortName,
                    TitleFontSize = 14,
                    FontSize = 14,
                    IsPanEnabled = false,
                };
                plotModel.Axes.Add(zAxis);
            }

            // Cleared so that the toggles match the series of the new model, one per component.
            togglePanel.Children.Clear();
            // Colours cycle through DefaultColors by index modulo its count, so components past
            // the end of the palette reuse colours from the start.
            for (int i = 0; i < calculator.FreezingPropensityDataTable.ComponentCount; ++i)
            {
                OxyPlot.Series.LineSeries series = new()
                {
                    Title = calculator.FreezingPropensityDataTable.ComponentNames[i],
                    Color = plotModel.DefaultColors[i % plotModel.DefaultColors.Count],
                    StrokeThickness = 2
                };

                for (int j = 0; j < calculator.FreezingPropensityDataTable.Items.Count; ++j)
                {
                    FreezingPropensityRow row = calculator.FreezingPropensityDataTable.Items[j];
                    // The x value is the plotted variable and the y value is component i's
                    // propensity in that row.
                    series.Points.Add(new DataPoint(varyPressure ? row.Pressure : row.Temperature, row.Propensities[i]));
                }
                plotModel.Series.Add(series);

                MyToggleButton toggleButton = new()
                {
                    Content = calculator.FreezingPropensityDataTable.ComponentNames[i],
                    IsChecked = true,
                    Margin = new Thickness(2)
                };

                // Each handler captures this iteration's series; InvalidatePlot(true) redraws the
                // plot after the visibility change.
                toggleButton.Checked += (s, e) =>
                {
                    series.IsVisible = true;
                    plotView.InvalidatePlot(true);
                };

                toggleButton.Unchecked += (s, e) =>
                {
                    series.IsVisible = false;
                    plotView.InvalidatePlot(true);
                };
                togglePanel.Children.Add(toggleButton);
            }

            if (varyVariable)
            {
                // Plot the accompanying temperature/pressure values on the secondary axis
                OxyPlot.Series.LineSeries series = new()
                {
                    YAxisKey = "SecondaryAxis",
                    Color = OxyColors.Gray,
                    LineStyle = LineStyle.Dash,
                    StrokeThickness = 1,
                    Title = varyPressure ? "Temperature" : "Pressure"
                };

                foreach (FreezingPropensityRow row in calculator.FreezingPropensityDataTable.Items)
                {
                    // Pairs each plotted x value with the other variable, drawn against the
                    // right-hand SecondaryAxis.
                    series.Points.Add(new DataPoint(varyPressure ? row.Pressure : row.Temperature, varyPressure ? row.Temperature : row.Pressure));
                }
                plotModel.Series.Add(series);
            }

            plotModel.IsLegendVisible = true;
            plotModel.LegendPlacement = LegendPlacement.Outside;
            plotModel.LegendPosition = LegendPosition.BottomCenter;
            plotModel.LegendOrientation = LegendOrientation.Horizontal;

            plotView.Model = plotModel;
            // Fits the x axis to the data extent after the model is assigned.
            xAxis.Zoom(xAxis.DataMinimum, xAxis.DataMaximum);
        }

        /// <summary>
        /// Any edit to an input invalidates and hides the results because they no longer match the
        /// inputs; text set while the window loads is not an edit.
        /// </summary>
        private void TextBoxPMin_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (IsLoaded) calculator.OutputValid = false;
            HideOutputs();
        }

        private void TextBoxPMax_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (IsLoaded) calculator.OutputValid = false;
            HideOutputs();
        }

        private void TextBoxTMin_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (IsLoaded) calculator.OutputValid = false;
            HideOutputs();
        }

        private void TextBoxTMax_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (IsLoaded) calculator.OutputValid = false;
            HideOutputs();
        }

        private void TextBoxPoints_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (IsLoaded) calculator.OutputValid = false;
            HideOutputs();
        }
        #endregion Private Methods
    }
}
