/*
 * Runs the equilibrium hydrogen calculation and shows its result as a chart and a table. The user
 * sets the range on the Options tab, and Calculate commits the point count and runs the shared
 * calculator. Only when the calculator reports valid output does it rebuild the chart and move to
 * the Graph tab. The TabControl's own headers are hidden, so the three SelectableButtons calling
 * SelectTab are the only way to change tabs, and SelectTab also swaps Calculate for Copy. The grid
 * reads the calculator's table directly, while the chart is rebuilt from that table on every
 * Populate call.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Series;
using ThermoFAST.EquilibriumHydrogen;
using ThermoFAST.Physical;
using ThermoFAST.Message;

namespace ThermoFAST.WpfViews
{
    public partial class EquilibriumHydrogenWindow
    {
        private readonly TFCalculator controller;
        /// <summary>
        /// Taken once from controller.EquilibriumHydrogenCalculator in the constructor; other
        /// methods reach the same object either through this field or through controller.
        /// </summary>
        private readonly Calculator calculator;
        /// <summary>
        /// The tab buttons call SelectTab through this main window's equilibriumHydrogenWindow
        /// rather than through this, and Window_Closed gives it focus back.
        /// </summary>
        private readonly MainWindow mainWindow = Application.Current.MainWindow as MainWindow;
        /// <summary>
        /// Keys must match those in buttonLookup, because SelectTab indexes both dictionaries with
        /// the same tab name.
        /// </summary>
        private readonly Dictionary<string, TabItem> tabControlLookup = new Dictionary<string, TabItem>();
        private readonly Dictionary<string, ThermoFAST.WpfControls.SelectableButton> buttonLookup = new Dictionary<string, ThermoFAST.WpfControls.SelectableButton>();

        /// <summary>
        /// Holds the name of the highlighted button so SelectTab can deselect it. It is set before
        /// the first SelectTab call so that lookup always finds a key.
        /// </summary>
        private string currentButton;


        public EquilibriumHydrogenWindow(TFCalculator controller)
        {
            this.controller = controller;
            calculator = controller.EquilibriumHydrogenCalculator;
            InitializeComponent();
            // These limits of 2 and 2000 match the ones ButtonCalculate_Click passes when
            // committing the count, so change both together.
            textBoxNumberOfPoints.ToolTip = CurveLimits.PointCountError(2, "Number of points", 2000);
            // Bindings in the window resolve against the property names of this anonymous object:
            // controller, calculator, userUnits and temperatureUnits.
            DataContext = new { controller, calculator, userUnits = controller.UserUnits, temperatureUnits = Unit.CustomTemperatureUnits };
            InitializeControls();

        }

        private void InitializeControls()
        {
            Style style = new Style();
            style.Setters.Add(new Setter(VisibilityProperty, Visibility.Collapsed));

            // Collapsing every TabItem container hides the tab headers. The tabs still exist and
            // switch through IsSelected.
            tabControl.ItemContainerStyle = style;

            tabControlLookup.Add("Options", this.tabOptions);
            tabControlLookup.Add("Graph", this.tabGraph);
            tabControlLookup.Add("Data", this.tabData);

            buttonLookup.Add("Options", this.buttonOptions);
            buttonLookup.Add("Graph", this.buttonGraph);
            buttonLookup.Add("Data", this.buttonData);

            currentButton = "Options";

            this.SelectTab("Options");

            // The grid shows whatever the calculator's table holds. Grid and plot stay hidden
            // until the first valid result.
            dataGridEquilibriumHydrogen.ItemsSource = controller.EquilibriumHydrogenCalculator.EquilibriumHydrogenDataTable;
            dataGridEquilibriumHydrogen.Visibility = Visibility.Hidden;
            this.plotViewEquilibriumHydrogen.Visibility = Visibility.Hidden;

        }

        /// <summary>
        /// Replaces the chart with a new PlotModel each call. It takes the axis title from the
        /// current temperature unit, so calling it again after a unit change relabels the axis.
        /// </summary>
        private void Populate()
        {
            PlotModel plot = new PlotModel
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


            LinearAxis xAxis = new LinearAxis
            {
                Position = AxisPosition.Bottom,
                Title = "T / " + controller.UserUnits.TemperatureUnit.ShortName,
                TitleFontSize = 14,
                FontSize = 14,
                IsPanEnabled = false
            };
            plot.Axes.Add(xAxis);

            LinearAxis yAxis = new LinearAxis
            {
                Position = AxisPosition.Left,
                Title = "Fraction",
                TitleFontSize = 14,
                FontSize = 14,
                IsPanEnabled = false
            };
            plot.Axes.Add(yAxis);

            plot.Title = "Ortho and Para Fractions in Equilibrium Hydrogen";

            // Ortho takes the first palette colour and para the second.
            LineSeries lineSeriesOrthoFraction = new LineSeries
            {
                Title = "Ortho Fraction",
                StrokeThickness = 2,
                Color = plot.DefaultColors[0]
            };

            LineSeries lineSeriesParaFraction = new LineSeries
            {
                Title = "Para Fraction",
                StrokeThickness = 2,
                Color = plot.DefaultColors[1]
            };

            // Each table row adds one point to each series, with temperature on x. An empty table
            // gives two empty series.
            foreach (var item in calculator.EquilibriumHydrogenDataTable)
            {
                lineSeriesOrthoFraction.Points.Add(new DataPoint(item.Temperature, item.OrthoFraction));
                lineSeriesParaFraction.Points.Add(new DataPoint(item.Temperature, item.ParaFraction));
            }

            plot.Series.Add(lineSeriesOrthoFraction);
            plot.Series.Add(lineSeriesParaFraction);

            plot.IsLegendVisible = true;
            plot.LegendPlacement = LegendPlacement.Outside;
            plot.LegendPosition = LegendPosition.BottomCenter;
            plot.LegendOrientation = LegendOrientation.Horizontal;
            plot.LegendFontSize = 14;

            plotViewEquilibriumHydrogen.Model = plot;
            // Zooms the x axis to the span of the temperature data.
            xAxis.Zoom(xAxis.DataMinimum, xAxis.DataMaximum);
            this.plotViewEquilibriumHydrogen.Visibility = Visibility.Visible;
            this.dataGridEquilibriumHydrogen.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Throws for an unknown name and does nothing if the tab is already showing. For example,
        /// going from Options to Data deselects Options, selects Data, hides Calculate and shows
        /// Copy.
        /// </summary>
        public void SelectTab(string newTabName)
        {
            TabItem newTab;
            if (this.tabControlLookup.ContainsKey(newTabName))
            {
                newTab = this.tabControlLookup[newTabName];
            }
            else
            {
                throw new Exception("Tab " + newTabName + " not found!");
            }

            // Returning here also leaves currentButton unchanged, so the same button is never
            // deselected and reselected.
            if (newTab.IsSelected) return;

            newTab.IsSelected = true;

            this.buttonLookup[currentButton].Deselect();
            this.buttonLookup[newTabName].Select();
            this.currentButton = newTabName;

            if (newTabName == "Options")
            {
                buttonCalculate.Visibility = Visibility.Visible;
                buttonCopy.Visibility = Visibility.Hidden;
                return;
            }

            buttonCalculate.Visibility = Visibility.Hidden;
            buttonCopy.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Redraws only when a valid result exists, because Populate reads the table and the unit
        /// name.
        /// </summary>
        public void UpdateUnits()
        {
            if (calculator.OutputValid)
            {
                Populate();
            }
        }


        private void ButtonCalculate_Click(object sender, RoutedEventArgs e)
        {
            // Marks the output invalid and hides the results first, so a rejected point count or a
            // failed run leaves no stale chart, table or Copy button showing.
            calculator.OutputValid = false;
            this.plotViewEquilibriumHydrogen.Visibility = Visibility.Hidden;
            this.dataGridEquilibriumHydrogen.Visibility = Visibility.Hidden;
            this.buttonCopy.IsEnabled = false;

            if (!ThermoFAST.Utility.CurveInput.CommitPointCount(textBoxNumberOfPoints, 2, "Number of points", 2000))
                return;

            controller.EquilibriumHydrogenCalculator.Run();
            // Messages collected during Run are shown before validity is checked, so warnings
            // appear even when the run fails.
            ThermoFAST.Utility.Misc.ProcessMessages(controller.Messages);

            if (controller.EquilibriumHydrogenCalculator.OutputValid)
            {
                Populate();
                this.buttonCopy.IsEnabled = true;
                this.SelectTab("Graph");
            }
        }


        /// <summary>
        /// Copies according to the visible tab. Nothing is copied from Options, where the Copy
        /// button is hidden. Afterwards the chart is rebuilt from the table.
        /// </summary>
        private void ButtonCopy_Click(object sender, RoutedEventArgs e)
        {
            // This local hides the field but reads the same controller property.
            Calculator calculator = controller.EquilibriumHydrogenCalculator;

            if (tabGraph.IsSelected)
            {
                if (this.plotViewEquilibriumHydrogen.Model != null)
                {
                    System.Windows.Clipboard.SetImage(new OxyPlot.Wpf.PngExporter().ExportToBitmap(this.plotViewEquilibriumHydrogen.Model));
                    ThermoFAST.Utility.Misc.ProcessMessage(new CopiedToClipboard());
                }
                else ThermoFAST.Utility.Misc.ProcessMessage(new NoDataToCopy());

            }
            else if (tabData.IsSelected)
            {
                if (calculator.EquilibriumHydrogenDataTable.Count > 0)
                {
                    // The table's ToString supplies the clipboard text.
                    Clipboard.SetText(calculator.EquilibriumHydrogenDataTable.ToString());
                    ThermoFAST.Utility.Misc.ProcessMessage(new CopiedToClipboard());
                }
                else ThermoFAST.Utility.Misc.ProcessMessage(new NoDataToCopy());
            }

            Populate();
        }


        /// <summary>
        /// Typed text containing any non-digit is marked handled and never reaches the box, so
        /// signs and decimal points are refused.
        /// </summary>
        private void IntegerValidationTextBox(object sender, TextCompositionEventArgs e)
        {
            Regex regex = new Regex("[^0-9]+"); //regex that matches disallowed text
            e.Handled = regex.IsMatch(e.Text);
        }


        private void Window_Closed(object sender, EventArgs e)
        {
            mainWindow.Focus();
        }

        private void ButtonGraph_Click(object sender, RoutedEventArgs e)
        {
            mainWindow.equilibriumHydrogenWindow.SelectTab("Graph");
        }

        private void ButtonData_Click(object sender, RoutedEventArgs e)
        {
            mainWindow.equilibriumHydrogenWindow.SelectTab("Data");
        }

        private void ButtonOptions_Click(object sender, RoutedEventArgs e)
        {
            mainWindow.equilibriumHydrogenWindow.SelectTab("Options");
        }

        private void TextBoxMinTemperature_TextChanged(object sender, TextChangedEventArgs e)
        {

        }

        private void TextBoxMaxTemperature_TextChanged(object sender, TextChangedEventArgs e)
        {

        }

        private void TextBoxNumberOfPoints_TextChanged(object sender, TextChangedEventArgs e)
        {

        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
    }
}
