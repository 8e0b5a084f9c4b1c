/*
 * Shows a window that sets up, runs and displays a solid precipitation curve for the controller's
 * mixture. The constructor wires the calculator and an anonymous DataContext, and
 * InitializeControls sets up tab navigation and redraws any valid earlier result. The Calculate
 * button checks the inputs, runs calculator.Run on a worker thread with a busy window that reports
 * progress and can cancel, then PlotPrecipitationCurve either plots the result and switches to
 * Graph or hides the outputs. Populate builds the OxyPlot model from
 * calculator.PrecipitationCurveDataTable, and HideOutputs/UnhideOutputs keep the plot, table and
 * Copy button shown or hidden together.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Series;
using ThermoFAST.PrecipitationCurve;
using ThermoFAST.Physical;
using ThermoFAST.Message;
using ThermoFAST.Utility;
using ThermoFAST.WpfControls;
using ThermoFAST.Solid;
using UIElement = System.Windows.UIElement;

namespace ThermoFAST.WpfViews
{
    public partial class PrecipitationCurveWindow : Window, System.Windows.Markup.IComponentConnector
    {
        /// <summary>
        /// Supplies the units, the messages, the mixture and the SolidCalculator that holds the
        /// range and plot variable read by Populate and SelectedPlotRangeIsValid.
        /// </summary>
        TFCalculator controller;
        PrecipitationCurve.Calculator calculator;
        /// <summary>
        /// Both lookups use the same keys, "Options", "Graph" and "Data", so SelectTab can find the
        /// tab and its side button from one name.
        /// </summary>
        Dictionary<string, TabItem> tabControlLookup = new Dictionary<string, TabItem>();
        Dictionary<string, PrecipitationCurveTabButton> buttonLookup = new Dictionary<string, PrecipitationCurveTabButton>();
        BusyWindow busyWindow;
        /// <summary>
        /// Set only for the length of a run: created just before calculator.Run and disposed and
        /// nulled in the finally block.
        /// </summary>
        CancellationTokenSource cancellation;
        /// <summary>
        /// Blocks a second Calculate click and vetoes closing the window while the worker task is
        /// running.
        /// </summary>
        bool calculationRunning = false;
        /// <summary>
        /// Key of the side button now highlighted, so SelectTab knows which one to deselect.
        /// </summary>
        string currentButton;

        public PrecipitationCurveWindow(TFCalculator controller)
        {
            this.controller = controller;
            calculator = controller.PrecipitationCurveCalculator;
            InitializeComponent();
            // The limits 1 and 2000 here must match the ones passed to CurveInput.CommitPointCount
            // in ButtonCalculate_Click, or the tooltip will give the wrong range.
            textBoxPoints.ToolTip = CurveLimits.PointCountError(1, "Number of points", 2000);
            // The XAML bindings use these property names, such as
            // solidCalculator.SolidFormationMinPressure and units.PressureUnit, so renaming a
            // member breaks its binding.
            DataContext = new
            {
                controller = controller,
                calculator = calculator,
                precipitationCurve = calculator.PrecipitationCurveDataTable,
                units = controller.UserUnits,
                pressureUnits = Unit.CustomPressureUnits,
                temperatureUnits = Unit.CustomTemperatureUnits,
                percentCompositionUnits = Unit.CustomPercentCompositionUnits,
                solidFormationPlotVariables = System.Enum.GetValues(typeof(SolidFormationPlotVariableType)),
                solidCalculator = controller.SolidCalculator
            };
            // Runs after DataContext is set, so a redraw from earlier output already has bound
            // units and range values.
            InitializeControls();
        }

        private void InitializeControls()
        {
            // Collapse the tab headers.
            Style tabItemStyle = new Style();
            // Collapsing every TabItem hides the built-in headers, so the side buttons and
            // SelectTab are the only way to change tabs.
            tabItemStyle.Setters.Add(new Setter(UIElement.VisibilityProperty, Visibility.Collapsed));
            tabControl.ItemContainerStyle = tabItemStyle;

            // Add lookups for changing tabs.
            tabControlLookup.Add("Options", tabOptions);
            tabControlLookup.Add("Graph", tabGraph);
            tabControlLookup.Add("Data", tabData);
            buttonLookup.Add("Options", buttonOptions);
            buttonLookup.Add("Graph", buttonGraph);
            buttonLookup.Add("Data", buttonData);

            currentButton = "Options";

            // Hide all tabs except Options tab.
            SelectTab("Options");
            // The grid shares the calculator's Items collection with Populate, so table and plot
            // always show the same rows.
            dataGridPrecipitationCurve.ItemsSource = calculator.PrecipitationCurveDataTable.Items;

            // Plot existing precipitation curve, if data exists and is valid.
            if (dataGridPrecipitationCurve.Items.Count != 0 & calculator.OutputValid)
            {
                // Only an earlier valid result is redrawn when the window opens; otherwise the
                // empty table is hidden.
                Populate();
            }
            else
            {
                dataGridPrecipitationCurve.Visibility = Visibility.Hidden;
            }
            PopulateInfoButtons();
        }

        /// <summary> Plots the amount of solid precipitated as a function of pressure or temperature. </summary>
        private void Populate()
        {
            var plotModel1 = new PlotModel();
            plotModel1.DefaultColors = new List<OxyColor> {
            OxyColor.FromArgb(255, 55, 126, 184),
            OxyColor.FromArgb(255, 228, 26, 28),
            OxyColor.FromArgb(255, 77, 175, 74),
            OxyColor.FromArgb(255, 152, 78, 163),
            OxyColor.FromArgb(255, 255, 127, 0),
            OxyColor.FromArgb(255, 255, 215, 0),
            OxyColor.FromArgb(255, 166, 86, 40),
            OxyColor.FromArgb(255, 247, 129, 191),
            OxyColor.FromArgb(255, 153, 153, 153) };

            // When the selected plot variable is Pressure the x axis carries pressure, and in the
            // other case temperature; the rest of Populate branches on this flag.
            bool plotVsPressure = controller.SolidCalculator.SolidFormationPlotVariable == SolidFormationPlotVariableType.Pressure;

            LinearAxis xAxis = new LinearAxis();
            xAxis.Position = AxisPosition.Bottom;
            xAxis.Title = plotVsPressure ? "p / " + controller.UserUnits.PressureUnit.ShortName : "T / " + controller.UserUnits.TemperatureUnit.ShortName;
            xAxis.TitleFontSize = 14;
            xAxis.FontSize = 14;
            xAxis.IsPanEnabled = false;
            plotModel1.Axes.Add(xAxis);

            LinearAxis axisY = new LinearAxis();
            axisY.Position = AxisPosition.Left;
            axisY.Title = "Predicted solid precipitation amount / " + controller.UserUnits.PercentCompositionUnit.ShortName;
            axisY.TitleFontSize = 14;
            axisY.FontSize = 14;
            axisY.IsPanEnabled = false;
            plotModel1.Axes.Add(axisY);

            // True when the variable not on the x axis spans a range, for example a pressure sweep
            // with temperature from 300 to 350 rather than 300 to 300.
            bool plotingAgainst1D = plotVsPressure ? controller.SolidCalculator.SolidFormationMaxTemperature != controller.SolidCalculator.SolidFormationMinTemperature : controller.SolidCalculator.SolidFormationMaxPressure != controller.SolidCalculator.SolidFormationMinPressure;
            // With a fixed other variable the title carries its single value and unit; with a
            // range the plain title is used and a secondary axis shows it instead.
            plotModel1.Title = plotingAgainst1D ? "Solid Precipitation Curve" : plotVsPressure ? $"Solid Precipitation Curve ({Validation.FormatDouble(controller.SolidCalculator.SolidFormationMinTemperature, "-")} {controller.UserUnits.TemperatureUnit})" : $"Solid Precipitation Curve ({Validation.FormatDouble(controller.SolidCalculator.SolidFormationMinPressure, "-")} {controller.UserUnits.PressureUnit})";

            if (plotingAgainst1D)
            {
                LinearAxis axisY2 = new LinearAxis();
                axisY2.Position = AxisPosition.Right;
                // The key ties the dashed secondary series to this right-hand axis instead of the
                // default left one.
                axisY2.Key = "SecondaryAxis";
                axisY2.Title = plotVsPressure ? "T / " + controller.UserUnits.TemperatureUnit.ShortName : "p / " + controller.UserUnits.PressureUnit.ShortName;
                axisY2.TitleFontSize = 14;
                axisY2.FontSize = 14;
                axisY2.IsPanEnabled = false;
                plotModel1.Axes.Add(axisY2);
            }

            LineSeries primarySeries = new LineSeries();
            primarySeries.Title = "Solid Precipitation Curve";
            primarySeries.StrokeThickness = 2;
            // Gives the main curve the first palette colour; the secondary series sets its own
            // gray.
            primarySeries.Color = plotModel1.DefaultColors[0];
            foreach (var curveData in calculator.PrecipitationCurveDataTable.Items)
            {
                primarySeries.Points.Add(new DataPoint(plotVsPressure ? curveData.Pressure : curveData.Temperature, curveData.SolidPercentComposition));
            }
            plotModel1.Series.Add(primarySeries);

            if (plotingAgainst1D)
            {
                LineSeries secondarySeries = new LineSeries();
                secondarySeries.YAxisKey = "SecondaryAxis";
                secondarySeries.Color = OxyColors.Gray;
                secondarySeries.LineStyle = LineStyle.Dash;
                secondarySeries.StrokeThickness = 1;
                secondarySeries.Title = plotVsPressure ? "Temperature" : "Pressure";
                foreach (var curveData in calculator.PrecipitationCurveDataTable.Items)
                {
                    // Plots the other variable at each x point, so the user can see how it varies
                    // along the curve.
                    secondarySeries.Points.Add(new DataPoint(plotVsPressure ? curveData.Pressure : curveData.Temperature, plotVsPressure ? curveData.Temperature : curveData.Pressure));
                }
                plotModel1.Series.Add(secondarySeries);
            }
            // The legend is needed only when there are two series to tell apart.
            plotModel1.IsLegendVisible = plotingAgainst1D;
            plotModel1.LegendPlacement = LegendPlacement.Outside;
            plotModel1.LegendPosition = LegendPosition.BottomCenter;
            plotModel1.LegendOrientation = LegendOrientation.Horizontal;
            plotModel1.LegendFontSize = 14;
            plotViewPrecipitationCurve.Model = plotModel1;
            // Asks the x axis to span from its data minimum to its data maximum.
            xAxis.Zoom(xAxis.DataMinimum, xAxis.DataMaximum);

            // Every successful draw also shows the plot and table and enables Copy.
            UnhideOutputs();
        }

        public void PopulateInfoButtons()
        {
            infoButtonWaxy.MessageTitle = "Waxy Components";
            infoButtonWaxy.MessageBody = "Enables solids precipitation only for n-paraffin pseudocomponents with a pseudo carbon number above 20. \n\nRecommended only for highly waxy mixtures.";
            infoButtonSolidsUnits.MessageTitle = "Solids units";
            infoButtonSolidsUnits.MessageBody = "Units for the amount of solids precipitated in the generated precipitation curve.";
        }

        public void SelectTab(string newTabName)
        {
            TabItem newTab = null;
            if (tabControlLookup.ContainsKey(newTabName)) { newTab = tabControlLookup[newTabName]; }
            else { throw new Exception($"Tab {newTabName} not found!"); }
            // Reselecting the current tab does nothing, so the button highlight and Calculate/Copy
            // visibility stay as they are.
            if (newTab.IsSelected) { return; }
            newTab.IsSelected = true;

            // Unselect current button.
            buttonLookup[currentButton].Deselect();

            // Select new button.
            buttonLookup[newTabName].Select();
            // Updated only after the old button is deselected, so the next call deselects the
            // right button.
            currentButton = newTabName;

            // Modifier buttons.
            if (newTabName == "Options")
            {
                // Calculate is offered only on Options and Copy only on Graph or Data, so Copy
                // never sees the Options tab.
                buttonCalculate.Visibility = Visibility.Visible;
                buttonCopy.Visibility = Visibility.Hidden;
            } 
            else
            {
                buttonCalculate.Visibility = Visibility.Hidden;
                buttonCopy.Visibility = Visibility.Visible;
            }
        }

        /// <summary> Perform calculation. </summary>
        private void PlotPrecipitationCurve()
        {
            // Pending controller messages are shown before the output data is rebuilt.
            Misc.ProcessMessages(controller.Messages);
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
                // The view moves to the graph only for a valid result; HideOutputs has already
                // returned to Options otherwise.
                SelectTab("Graph");
            }
        }

        public void UpdateUnits()
        {
            // The calculator converts its table to the current units first, then the plot is
            // rebuilt so its axis titles and labels match; neither acts without a valid result.
            calculator.UpdateUnits(controller.UserUnits);
            if (calculator.OutputValid)
            {
                Populate();
            }
        }

        /// <summary> Hides outputs (graphs and tables). </summary>
        public void HideOutputs()
        {
            plotViewPrecipitationCurve.Visibility = Visibility.Hidden;
            dataGridPrecipitationCurve.Visibility = Visibility.Hidden;
            buttonCopy.IsEnabled = false;
            // Any hide also returns the user to Options, so editing an input while on Graph or
            // Data switches tabs.
            SelectTab("Options");
        }

        /// <summary> Un-hides outputs (graphs and tables). </summary>
        public void UnhideOutputs()
        {
            plotViewPrecipitationCurve.Visibility = Visibility.Visible;
            dataGridPrecipitationCurve.Visibility = Visibility.Visible;
            buttonCopy.IsEnabled = true;
        }

        private bool SelectedPlotRangeIsValid()
        {
            bool plotVsPressure = controller.SolidCalculator.SolidFormationPlotVariable == SolidFormationPlotVariableType.Pressure;
            bool sameTemperature = controller.SolidCalculator.SolidFormationMinTemperature == controller.SolidCalculator.SolidFormationMaxTemperature;
            bool samePressure = controller.SolidCalculator.SolidFormationMinPressure == controller.SolidCalculator.SolidFormationMaxPressure;
            // Only the x-axis variable must span a range. For example, with plot variable
            // Pressure, pressures of 100 to 100 fail and the message asks for a different
            // minimum and maximum pressure.
            bool invalidPlot = plotVsPressure ? samePressure : sameTemperature;
            if (!invalidPlot) { return true; }

            string plotVariable = plotVsPressure ? "pressure" : "temperature";
            MessageBox.Show($"The minimum and maximum {plotVariable} must be different when plotting with respect to {plotVariable}.", "Invalid Plot Range", MessageBoxButton.OK, MessageBoxImage.Exclamation);
            return false;
        }

        /// <summary> Repopulates results when user toggles between pressure against temperature. </summary>
        private void ComboBoxPlotVariable_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // IsLoaded keeps this handler idle while the window is still being built and the
            // binding first sets the selection; a collapsed range shows a message and leaves the
            // old plot.
            if (IsLoaded && calculator.OutputValid && SelectedPlotRangeIsValid())
            {
                Populate();
            }
        }

        /// <summary> Event triggered when pressing calculate button. </summary>
        private async void ButtonCalculate_Click(object sender, RoutedEventArgs e)
        {
            if (calculationRunning)
            {
                // A second click while a run is in progress only brings the busy window forward.
                busyWindow?.Focus();
                return;
            }

            if (!CurveInput.CommitPointCount(textBoxPoints, 1, "Number of points", 2000))
            {
                // A bad point count also marks the old output invalid, so it cannot be redrawn
                // later with the new settings.
                calculator.OutputValid = false;
                HideOutputs();
                return;
            }

            if (!SelectedPlotRangeIsValid()) { return; }
            calculator.WaxOnly = checkBoxWaxy.IsChecked.GetValueOrDefault();
            // A finished busy window from an earlier run is closed before a new one is created.
            if (busyWindow != null && busyWindow.IsLoaded) { busyWindow.Close(); }
            cancellation = new CancellationTokenSource();
            calculationRunning = true;
            UIElement controls = (UIElement)Content;
            // Disabling the whole content blocks every input edit while the worker reads the
            // calculator's settings.
            controls.IsEnabled = false;
            HideOutputs();
            // Old outputs are cleared before the run, so a failed or cancelled run cannot leave
            // stale rows behind.
            calculator.ClearOutputs();
            try
            {
                busyWindow = new BusyWindow { Owner = this };
                // The cancel callback only signals the token; the calculator checks it, and the
                // busy window's text says cancelling happens after the current flash.
                busyWindow.EnableProgress(() => cancellation.Cancel(), "Solid Precipitation Curve Progress", "Cancelling after the current flash…");
                busyWindow.Show();
                // The calculation runs on a thread-pool thread; the code after the await runs back
                // on the UI thread, so PlotPrecipitationCurve can touch controls.
                await Task.Run(() => calculator.Run(cancellation.Token, new Action<CalculationProgress>(busyWindow.ReportProgress)));
                PlotPrecipitationCurve();
                return;
            }
            catch (Exception)
            {
                // Any exception from the run or the plotting marks output invalid, hides results
                // and shows a DllError message.
                calculator.OutputValid = false;
                HideOutputs();
                Misc.ProcessMessage(new DllError());
                return;
            }
            finally
            {
                if (busyWindow != null && busyWindow.IsLoaded)
                {
                    // The final status checks cancellation before validity, so a cancelled run
                    // reports "Calculation cancelled" even if some output exists.
                    busyWindow.Complete(calculator.WasCancelled ? "Calculation cancelled" : calculator.OutputValid ? "Calculation finished" : "Calculation finished without results");
                }
                // The finally block runs after both the return in try and the catch, so controls
                // are always re-enabled and the token source always disposed.
                calculationRunning = false;
                controls.IsEnabled = true;
                cancellation.Dispose();
                cancellation = null;
            }
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            if (calculationRunning)
            {
                // Closing during a run asks the calculation to cancel and keeps the window open;
                // the user must close again after the run ends.
                busyWindow?.RequestCancellation();
                e.Cancel = true;
            }

            base.OnClosing(e);
        }

        /// <summary> Perform copy button action dependent on current displayed tab. </summary>
        private void ButtonCopy_Click(object sender, RoutedEventArgs e)
        {
            // Copy currently display tab.
            if (tabGraph.IsSelected)
            {
                if (plotViewPrecipitationCurve.Model != null)
                {
                    var pngExporter = new OxyPlot.Wpf.PngExporter();
                    // The plot is exported as a bitmap and copied to the clipboard as an image.
                    var bitmapImage = pngExporter.ExportToBitmap(plotViewPrecipitationCurve.Model);
                    Clipboard.SetImage(bitmapImage);
                    Misc.ProcessMessage(new CopiedToClipboard());
                }
                else
                {
                    Misc.ProcessMessage(new NoDataToCopy());
                }
            }
            else if (tabData.IsSelected)
            {
                if (calculator.PrecipitationCurveDataTable.Items.Count > 0)
                {
                    // The data table is copied as text built by its ToString.
                    Clipboard.SetText(calculator.PrecipitationCurveDataTable.ToString());
                    Misc.ProcessMessage(new CopiedToClipboard());
                }
                else
                {
                    Misc.ProcessMessage(new NoDataToCopy());
                }
            }
            // The plot model is rebuilt after any copy, which also shows the outputs again through
            // UnhideOutputs.
            Populate();
        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e) { Close(); }

        private void Window_Closed(object sender, EventArgs e) { Application.Current.MainWindow?.Focus(); }

        /// <summary>
        /// Any edit to a range or point-count box invalidates and hides the old outputs and returns
        /// to Options; text set while the window loads is not an edit.
        /// </summary>
        private void TextBoxPMin_TextChanged(object sender, TextChangedEventArgs e) { if (IsLoaded) calculator.OutputValid = false; HideOutputs(); }

        private void TextBoxPMax_TextChanged(object sender, TextChangedEventArgs e) { if (IsLoaded) calculator.OutputValid = false; HideOutputs(); }

        private void TextBoxTMin_TextChanged(object sender, TextChangedEventArgs e) { if (IsLoaded) calculator.OutputValid = false; HideOutputs(); }

        private void TextBoxTMax_TextChanged(object sender, TextChangedEventArgs e) { if (IsLoaded) calculator.OutputValid = false; HideOutputs(); }

        private void TextBoxPoints_TextChanged(object sender, TextChangedEventArgs e) { if (IsLoaded) calculator.OutputValid = false; HideOutputs(); }

        /// <summary>
        /// Turns solid formation on for every component of the user mixture; the None button turns
        /// it off for all.
        /// </summary>
        private void ButtonSolidComponentsAll_Click(object sender, RoutedEventArgs e) { controller.UserMixture.ToggleSolidFormation(true); }

        private void ButtonSolidComponentsNone_Click(object sender, RoutedEventArgs e) { controller.UserMixture.ToggleSolidFormation(false); }
    }
}
