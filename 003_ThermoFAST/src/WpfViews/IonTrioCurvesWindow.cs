/*
 * Runs an electrolyte curve calculation over a chosen number of points and shows the result on
 * three pages: options, graph and data. The built-in tab headers are hidden, so three custom
 * buttons switch pages through SelectTab, which keeps the current button's name in currentButton.
 * Calculate first validates the point count. ModalCalculation then commits the composition,
 * flushes the focused text box into its binding, runs the calculator and calls PlotIonTrioData.
 * PlotIonTrioData processes the messages and reads the output, then calls Populate, which rebuilds
 * the headers and a fresh OxyPlot model and shows both outputs. Any edit to the inputs or the
 * composition calls HideOutputs, which hides the results and returns to the options page.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Media;
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Series;
using OxyPlot.Wpf;
using ThermoFAST.IonTrio;
using ThermoFAST.Message;
using ThermoFAST.Physical;
using ThermoFAST.Utility;
using ThermoFAST.WpfControls;
using Axis = OxyPlot.Axes.Axis;
using LinearAxis = OxyPlot.Axes.LinearAxis;
using LineSeries = OxyPlot.Series.LineSeries;
using LogarithmicAxis = OxyPlot.Axes.LogarithmicAxis;

namespace ThermoFAST.WpfViews {
    /// <summary>
    /// Ion-Trio calculator window.
    /// </summary>
    public partial class IonTrioCurvesWindow : Window {
        /// <summary>
        /// Parent main window that launched this dialog.
        /// </summary>
        private readonly MainWindow mainWindow;

        /// <summary>
        /// Application model.
        /// </summary>
        private readonly TFCalculator controller;

        /// <summary>
        /// Ion Trio calculator.
        /// </summary>
        private readonly Calculator calculator;

        /// <summary>
        /// Dictionary containing tabs.
        /// </summary>
        private readonly Dictionary<string, TabItem> tabControlLookup = new Dictionary<string, TabItem>();

        /// <summary>
        /// Dictionary containing buttons.
        /// </summary>
        private readonly Dictionary<string, IonTrioCurvesTabButton> buttonLookup =
            new Dictionary<string, IonTrioCurvesTabButton>();

        /// <summary>
        /// Name of current selected tab.
        /// </summary>
        private string currentButton;

        /// <summary>
        /// Initializes a new instance of the window.
        /// </summary>
        /// <param name="mainWindow">Parent main window.</param>
        public IonTrioCurvesWindow(MainWindow mainWindow) : this(mainWindow.Calculator) {
            // Runs after the chained constructor has built and initialized the window; only this
            // constructor sets mainWindow, which the single-value link later uses.
            this.mainWindow = mainWindow;
        }

        /// <summary>
        /// Initializes a new instance of the window.
        /// </summary>
        /// <param name="controller">Application model.</param>
        public IonTrioCurvesWindow(TFCalculator controller) {
            // Assign
            this.controller = controller;
            // The window works on the controller's own Ion Trio calculator, so results from an
            // earlier run are still on that object when the window is opened again, which
            // InitializeControls checks for.
            calculator = controller.IonTrioCalculator;

            // Named controls such as textBoxPoints are assigned inside InitializeComponent, so
            // every control access in this constructor has to follow it.
            InitializeComponent();
            // The tooltip uses the same bounds, 2 and 2000, and the same label that
            // ButtonCalculate_Click passes to CommitPointCount, so the hint matches the check.
            textBoxPoints.ToolTip = CurveLimits.PointCountError(2, "Number of points", 2000);

            // Set data context.
            DataContext = new {
                controller,
                calculator,
                ionTrioData = calculator.IonTrioCurveDataTable,
                units = controller.UserUnits
            };

            // Initialize controls.
            InitializeControls();

            // Subscribe to composition changed
            compositionEditor.CompositionChanged += Composition_Changed;
        }

        /// <summary>
        /// Initializes controls.
        /// </summary>
        private void InitializeControls() {
            // Hide tabs.
            Style tabStyle = new Style();
            // A container style that collapses every TabItem hides the built-in tab headers; pages
            // change only through the top-row buttons calling SelectTab.
            tabStyle.Setters.Add(new Setter(VisibilityProperty, Visibility.Collapsed));
            tabControl.ItemContainerStyle = tabStyle;

            // Initialize lookup.
            tabControlLookup.Add("Options", tabOptions);
            tabControlLookup.Add("Graph", tabGraph);
            tabControlLookup.Add("Data", tabData);
            // Both lookups use the same three keys, because SelectTab indexes buttonLookup with
            // every name it has already found in tabControlLookup.
            buttonLookup.Add("Options", buttonOptions);
            buttonLookup.Add("Graph", buttonGraph);
            buttonLookup.Add("Data", buttonData);

            // Initialize current button.
            currentButton = "Options";
            // currentButton must be set first because SelectTab deselects
            // buttonLookup[currentButton]; SelectTab also returns early if the options tab is
            // already selected.
            SelectTab("Options");

            // Initialize data.
            dataGridIonTrioData.ItemsSource = calculator.IonTrioCurveDataTable.Items;
            // Headers are set even when there is no output, so the columns are labelled before the
            // first run.
            UpdateDataGridHeaders();
            // Earlier results on the shared calculator are drawn only when the table has rows and
            // OutputValid is true; otherwise the grid stays hidden until a calculation completes.
            if (dataGridIonTrioData.Items.Count != 0 & calculator.OutputValid) {
                // There are existing calculations to display.
                Populate();
            } else {
                // Clear output data and plot.
                dataGridIonTrioData.Visibility = Visibility.Hidden;
            }

            // Initialize button help messages.
            PopulateInfoButtons();
            // Column visibility is set here for the current calculation type, and again whenever
            // the composition changes.
            OnCalculationTypeChanged();
        }

        /// <summary>
        /// Sets column header with value or symbol and unit.
        /// </summary>
        /// <param name="column">Data grid column.</param>
        /// <param name="propertyId">Property identifier.</param>
        /// <param name="unit">Unit.</param>
        private void SetColumnHeader(DataGridColumn column, PropertyId propertyId, Unit unit = null) {
            // Headers are built by IonTrioPropertyLabels.Create from the property id, the
            // calculator and the unit; columns set without a unit pass null.
            column.Header = IonTrioPropertyLabels.Create(propertyId, calculator, unit);
        }

        /// <summary>
        /// Ion Trio model information button handler.
        /// </summary>
        private void ModelInfo_Click(object sender, RoutedEventArgs e) {
            IonTrioInfoWindow window = new IonTrioInfoWindow();
            window.Owner = this;
            window.ShowDialog();
        }

        /// <summary>
        /// Shows only the columns used by the selected calculation type.
        /// </summary>
        private void OnCalculationTypeChanged() {
            // columnMolality3, columnSiac3 and columnGamma2 are shown only for a ternary
            // calculation type and hidden for any other.
            Visibility ternaryVisibility = calculator.CalculationType.IsTernary ? Visibility.Visible : Visibility.Hidden;

            List<DataGridColumn> ternaryColumns = new List<DataGridColumn> {
                columnMolality3,
                columnSiac3,
                columnGamma2
            };

            foreach (DataGridColumn column in ternaryColumns) {
                column.Visibility = ternaryVisibility;
            }
        }

        /// <summary>
        /// Updates data grid headers.
        /// </summary>
        private void UpdateDataGridHeaders() {
            // Ionic strength and the three molality columns use moles per kilogram of water,
            // excess Gibbs energy uses joules per kilogram of water, and the remaining columns
            // pass no unit.
            Unit molality = Unit.MolesPerKilogramWater;
            SetColumnHeader(columnIonicStrength, PropertyId.IonicStrength, molality);
            SetColumnHeader(columnMolality1, PropertyId.Ion1Molality, molality);
            SetColumnHeader(columnMolality2, PropertyId.Ion2Molality, molality);
            SetColumnHeader(columnMolality3, PropertyId.Ion3Molality, molality);
            SetColumnHeader(columnSiac1, PropertyId.Ion1ActivityCoefficient);
            SetColumnHeader(columnSiac2, PropertyId.Ion2ActivityCoefficient);
            SetColumnHeader(columnSiac3, PropertyId.Ion3ActivityCoefficient);
            SetColumnHeader(columnGamma1, PropertyId.Electrolyte1MeanActivity);
            SetColumnHeader(columnGamma2, PropertyId.Electrolyte2MeanActivity);
            SetColumnHeader(columnOsmoticCoefficient, PropertyId.OsmoticCoefficient);
            SetColumnHeader(columnWaterActivity, PropertyId.WaterActivity);
            SetColumnHeader(columnExcessGibbsEnergy, PropertyId.ExcessGibbsEnergy,
                            Unit.JoulesPerKilogramWater);
        }

        /// <summary>
        /// Populates graph and data grid output.
        /// </summary>
        private void Populate() {
            // Headers are rebuilt on every redraw because UpdateUnits, the axis handlers and the
            // copy handler all go through this method.
            UpdateDataGridHeaders();

            // Prepare plot.
            PlotModel model = new PlotModel {
                DefaultColors = new List<OxyColor> {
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

            // Horizontal axis.
            LinearAxis horizontalAxis = new LinearAxis {
                Position = AxisPosition.Bottom,
                Title = calculator.IndependentVariable.GetLabelWithUnit(calculator, true),
                TitleFontSize = 14d,
                FontSize = 14d,
                IsPanEnabled = false
            };
            // The horizontal axis title comes from the selected independent variable with its
            // unit; panning is turned off on both axes.
            model.Axes.Add(horizontalAxis);

            // Vertical axis.
            Axis verticalAxis = checkBoxLogarithmicYAxis.IsChecked.GetValueOrDefault()
                ? new LogarithmicAxis()
                : (Axis)new LinearAxis();
            // The axis type is fixed when the model is built from the check box state, so toggling
            // the check box needs a new model, which LogarithmicYAxis_Click gets by calling
            // Populate again.
            verticalAxis.Position = AxisPosition.Left;
            verticalAxis.Title = calculator.DependentVariable.GetLabelWithUnit(calculator, true);
            verticalAxis.TitleFontSize = 14d;
            verticalAxis.FontSize = 14d;
            verticalAxis.IsPanEnabled = false;
            model.Axes.Add(verticalAxis);

            // The chart title puts the dependent variable's label first and joins it to the
            // independent variable's label with vs.
            model.Title = calculator.DependentVariable.GetLabel(calculator, true) + " vs " +
                          calculator.IndependentVariable.GetLabel(calculator, true);

            // Curve.
            LineSeries series = new LineSeries {
                Title = calculator.IndependentVariable.Name,
                StrokeThickness = 2d,
                Color = model.DefaultColors[0]
            };

            // Add points.
            foreach (IonTrioCurveData point in calculator.IonTrioCurveDataTable.Items) {
                // Both values start as NaN, so a variable that matches no branch below leaves NaN
                // in place; for the y value this turns every point into a gap.
                double xValue = double.NaN;
                double yValue = double.NaN;

                // Get X axis value.
                if (ReferenceEquals(calculator.IndependentVariable, GraphVariable.IonicStrength)) {
                    // Matching is by reference identity, so a branch is taken only when the
                    // selected variable is that exact static GraphVariable instance.
                    xValue = point.IonicStrength;
                } else if (ReferenceEquals(calculator.IndependentVariable, GraphVariable.Molality1)) {
                    xValue = point.Molality1;
                } else if (ReferenceEquals(calculator.IndependentVariable, GraphVariable.Molality2)) {
                    xValue = point.Molality2;
                } else if (ReferenceEquals(calculator.IndependentVariable, GraphVariable.Molality3)) {
                    xValue = point.Molality3;
                }

                // Get Y axis value.
                if (ReferenceEquals(calculator.DependentVariable, GraphVariable.Siac1)) {
                    yValue = point.Siac1;
                } else if (ReferenceEquals(calculator.DependentVariable, GraphVariable.Siac2)) {
                    yValue = point.Siac2;
                } else if (ReferenceEquals(calculator.DependentVariable, GraphVariable.Siac3)) {
                    yValue = point.Siac3;
                } else if (ReferenceEquals(calculator.DependentVariable, GraphVariable.Gamma1)) {
                    yValue = point.Gamma1;
                } else if (ReferenceEquals(calculator.DependentVariable, GraphVariable.Gamma2)) {
                    yValue = point.Gamma2;
                } else if (ReferenceEquals(calculator.DependentVariable, GraphVariable.OsmoticCoefficient)) {
                    yValue = point.OsmoticCoefficient;
                } else if (ReferenceEquals(calculator.DependentVariable, GraphVariable.WaterActivity)) {
                    yValue = point.WaterActivity;
                } else if (ReferenceEquals(calculator.DependentVariable, GraphVariable.ExcessGibbsEnergy)) {
                    yValue = point.ExcessGibbsEnergy;
                }

                // An undefined point makes the line break instead of drawing through it. NaN and
                // infinite values are dropped this way, and on a logarithmic axis so is any value
                // at or below zero: y = -0.3 or 0 becomes a gap, while y = 0.8 is plotted.
                series.Points.Add(double.IsNaN(yValue) || double.IsInfinity(yValue) ||
                                  (checkBoxLogarithmicYAxis.IsChecked.GetValueOrDefault() && yValue <= 0d)
                                      ? DataPoint.Undefined
                                      : new DataPoint(xValue, yValue));
            }

            model.Series.Add(series);

            // DataPoint.Undefined has NaN coordinates, so when every point was dropped on a
            // logarithmic axis the overlay message is shown over the chart; an empty series also
            // shows it, because TrueForAll returns true for no elements.
            logAxisMessage.Visibility = checkBoxLogarithmicYAxis.IsChecked.GetValueOrDefault() &&
                                        series.Points.TrueForAll(point => double.IsNaN(point.Y))
                                            ? Visibility.Visible
                                            : Visibility.Collapsed;

            // The legend is switched off; the placement and font settings that follow only take
            // effect if IsLegendVisible is set back to true.
            model.IsLegendVisible = false;
            model.LegendPlacement = LegendPlacement.Outside;
            model.LegendPosition = LegendPosition.BottomCenter;
            model.LegendOrientation = LegendOrientation.Horizontal;
            model.LegendFontSize = 14d;

            // Apply plot model to view.
            plotViewIonTrio.Model = model;

            // Zoom axes.
            horizontalAxis.Zoom(horizontalAxis.DataMinimum, horizontalAxis.DataMaximum);

            // Make plot view visible.
            UnhideOutputs();
        }

        /// <summary>
        /// Initializes info buttons.
        /// </summary>
        public void PopulateInfoButtons() {
        }

        /// <summary>
        /// Updates the binding source of textbox with keyboard focus and its decendents.
        /// </summary>
        /// <param name="parent">Element containing children.</param>
        private void UpdateTextBoxBindingSources(DependencyObject parent) {
            // If parent is null.
            if (parent == null) {
                // Recursion stops at a null element.
                return;
            }

            // If parent is a textbox.
            if (parent is TextBox box && box.IsKeyboardFocused) {
                // A TextBox Text binding writes back to its source on lost focus by default, so
                // without this the focused box's latest text would not reach the calculator before
                // the run.
                BindingExpression bindingExpression = box.GetBindingExpression(TextBox.TextProperty);
                bindingExpression?.UpdateSource();
            }

            // Go through children.
            int count = VisualTreeHelper.GetChildrenCount(parent);
            // Children are visited depth first through the visual tree; a box that is not in the
            // visual tree at this moment is not reached.
            for (int x = 0; x < count; x++) {
                UpdateTextBoxBindingSources(VisualTreeHelper.GetChild(parent, x));
            }
        }

        /// <summary>
        /// Selects a tab.
        /// </summary>
        /// <param name="newTabName">Name of new selected tab.</param>
        public void SelectTab(string newTabName) {
            // Get TabItem.
            TabItem selectedTab = null;

            // An unknown tab name throws, so callers may pass only Options, Graph or Data.
            if (tabControlLookup.ContainsKey(newTabName)) {
                selectedTab = tabControlLookup[newTabName];
            } else {
                throw new Exception("Tab " + newTabName + " not found!");
            }

            // Selecting the tab that is already selected does nothing, and the buttons and
            // currentButton stay as they are.
            if (selectedTab.IsSelected) {
                // Tab already selected.
                return;
            }

            // Select.
            selectedTab.IsSelected = true;
            // The old button is deselected before the new one is selected; currentButton still
            // names the old button here and is updated only afterwards.
            buttonLookup[currentButton].Deselect();
            buttonLookup[newTabName].Select();

            // Store current button.
            currentButton = newTabName;

            // Hide/show buttons.
            if (newTabName == "Options") {
                // Calculate is offered only on the options page and Copy only on the graph and
                // data pages; Hidden keeps each button's space in the row.
                buttonCalculate.Visibility = Visibility.Visible;
                buttonCopy.Visibility = Visibility.Hidden;
            } else {
                buttonCalculate.Visibility = Visibility.Hidden;
                buttonCopy.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Populates the plot window with Ion Trio data from the completed
        /// background calculation, then switches to the graph tab.
        /// Called as the completion callback of <see cref="ModalCalculation"/>.
        /// </summary>
        private void PlotIonTrioData() {
            // Update messages.
            Misc.ProcessMessages(controller.Messages);

            // Update output data.
            calculator.UpdateOutputData();

            // Update controls.
            if (calculator.OutputValid) {
                // UpdateOutputData runs before this check, so OutputValid reflects the finished
                // run; the graph page is selected whether or not anything was drawn.
                Populate();
            }

            // Switch to graph tab.
            SelectTab("Graph");
        }

        /// <summary>
        /// Updates the Ion Trio window using the currently selected TF units.
        /// </summary>
        public void UpdateUnits() {
            // Redraws only when there is valid output to relabel; otherwise hidden outputs stay
            // hidden.
            if (calculator.OutputValid) {
                Populate();
            }
        }

        /// <summary>
        /// Hides output data and plot.
        /// </summary>
        public void HideOutputs() {
            // Hide plot.
            plotViewIonTrio.Visibility = Visibility.Hidden;
            // The chart and grid are hidden rather than cleared; their data stays on the
            // calculator and reappears with the next Populate.
            dataGridIonTrioData.Visibility = Visibility.Hidden;

            // Disable copy button.
            buttonCopy.IsEnabled = false;

            // Switch to options tab.
            SelectTab("Options");
        }

        /// <summary>
        /// Unhides output data and plot.
        /// </summary>
        public void UnhideOutputs() {
            // Called at the end of every Populate, so the copy button is enabled again whenever a
            // chart has been built.
            plotViewIonTrio.Visibility = Visibility.Visible;
            dataGridIonTrioData.Visibility = Visibility.Visible;
            buttonCopy.IsEnabled = true;
        }

        /// <summary>
        /// Generates Ion Trio point.
        /// </summary>
        private void ButtonGenerateSingleValue_Click(object sender, RoutedEventArgs e) {
            // Validate inputs and switch to the single-result calculator.
            if (!compositionEditor.CommitEdits()) {
                // If the composition editor rejects its pending edits, the window stays open so
                // the user can correct them.
                return;
            }

            // The single-value window is opened through mainWindow before this curve window
            // closes.
            mainWindow.OpenIonTrioWindow();
            Close();
        }

        /// <summary>
        /// Calculate button handler.
        /// </summary>
        private void ButtonCalculate_Click(object sender, RoutedEventArgs e) {
            // Validate output resolution before creating an Ion Trio calculation.
            if (!CurveInput.CommitPointCount(textBoxPoints, 2, "Number of points", 2000)) {
                // A rejected point count marks the output invalid and hides the results before any
                // calculation is started, so old curves are not shown next to the rejected input.
                calculator.OutputValid = false;
                HideOutputs();
                return;
            }

            // Run the generation in the background.
            ModalCalculation.Run(this, "Electrolyte Curves",
                prepare: () => {
                    // The prepare step stops the run by throwing when the composition editor
                    // rejects its edits or when the composition is incomplete.
                    if (!compositionEditor.CommitEdits() || !calculator.Composition.IsComplete) {
                        throw new InvalidOperationException("Complete the electrolyte composition before calculating.");
                    }

                    // The focused text box is flushed after the composition check and before the
                    // work step, so the run uses the values that were just typed.
                    UpdateTextBoxBindingSources(this);
                },
                calculate: (worker, args) => {
                    // Run executes in the calculate delegate, whose worker and args parameters go
                    // unused; PlotIonTrioData, given as publish, reads the results afterwards.
                    calculator.Run();
                },
                publish: PlotIonTrioData);
        }

        /// <summary>
        /// Copy button handler.
        /// </summary>
        private void ButtonCopy_Click(object sender, RoutedEventArgs e) {
            // Store data.
            if (tabGraph.IsSelected) {
                // Copy graph.
                if (plotViewIonTrio.Model != null) {
                    // On the graph page the current model is exported to a bitmap with OxyPlot's
                    // PngExporter and placed on the clipboard as an image.
                    Clipboard.SetImage(new PngExporter().ExportToBitmap(plotViewIonTrio.Model));
                    Misc.ProcessMessage(new CopiedToClipboard());
                } else {
                    Misc.ProcessMessage(new NoDataToCopy());
                }
            } else if (tabData.IsSelected) {
                // Copy data.
                if (calculator.IonTrioCurveDataTable.Items.Count > 0) {
                    // On the data page the table's ToString text is copied; an empty table raises
                    // the no-data message instead.
                    Clipboard.SetText(calculator.IonTrioCurveDataTable.ToString());
                    Misc.ProcessMessage(new CopiedToClipboard());
                } else {
                    Misc.ProcessMessage(new NoDataToCopy());
                }
            }

            // The chart is rebuilt after every copy attempt, including attempts where nothing was
            // copied.
            Populate();
        }

        /// <summary>
        /// Close button handler.
        /// </summary>
        private void ButtonClose_Click(object sender, RoutedEventArgs e) {
            // Close window.
            Close();
        }

        /// <summary>
        /// Window closed event handler.
        /// </summary>
        /// <param name="sender">Control raising the event.</param>
        /// <param name="e">Event data.</param>
        private void Window_Closed(object sender, EventArgs e) {
            // Focus main window.
            Application.Current.MainWindow?.Focus();
        }

        /// <summary>
        /// Clear output data and plot.
        /// </summary>
        private void TextBoxIonicStrengthMin_TextChanged(object sender, TextChangedEventArgs e) {
            // Changing this range bound invalidates the results on show and returns to the options
            // page; the text the binding sets while the window is built is not an edit.
            if (IsLoaded) { calculator.OutputValid = false; HideOutputs(); }
        }

        /// <summary>
        /// Clear output data and plot.
        /// </summary>
        private void TextBoxIonicStrengthMax_TextChanged(object sender, TextChangedEventArgs e) {
            // Handled the same way as the minimum bound.
            if (IsLoaded) { calculator.OutputValid = false; HideOutputs(); }
        }

        /// <summary>
        /// Clear output data and plot.
        /// </summary>
        private void TextBoxPoints_TextChanged(object sender, TextChangedEventArgs e) {
            // Any edit to the point count invalidates and hides the results, which also switches
            // back to the options page through HideOutputs.
            if (IsLoaded) { calculator.OutputValid = false; HideOutputs(); }
        }

        /// <summary>
        /// Clear output data and plot when the chemical composition changes.
        /// </summary>
        private void Composition_Changed(object sender, EventArgs e) {
            // After the outputs are hidden, the ternary column visibility is recomputed, because
            // OnCalculationTypeChanged reads the calculation type from the calculator each time it
            // runs.
            HideOutputs();
            OnCalculationTypeChanged();
        }

        /// <summary>
        /// Click logarithmic Y-axis event handler.
        /// </summary>
        /// <param name="sender">Control raising the event.</param>
        /// <param name="e">Event data.</param>
        private void LogarithmicYAxis_Click(object sender, RoutedEventArgs e) {
            // Toggling the logarithmic axis rebuilds the model only when there is valid output;
            // Populate reads the check box state each time it runs.
            if (calculator.OutputValid) {
                Populate();
            }
        }

        /// <summary>
        /// Draws selected plot data.
        /// </summary>
        private void ComboBoxGraphAxis_DropDownClosed(object sender, EventArgs e) {
            // Closing either axis drop-down redraws the existing table using the calculator's
            // current independent and dependent variables, when that table is valid output.
            if (calculator.OutputValid) {
                Populate();
            }
        }
    }
}
