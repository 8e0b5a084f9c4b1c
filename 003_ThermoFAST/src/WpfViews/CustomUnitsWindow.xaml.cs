/*
 * Binds eight unit combo boxes to an anonymous DataContext. The context pairs the controller's
 * UserUnits with the fixed lists of allowed units from Unit. SelectedItem binds two-way by default
 * in WPF, so each selection is written straight into controller.UserUnits. There is no apply step,
 * and OK only closes the window.
 */
using System;
using System.Windows;
using ThermoFAST.Physical;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Interaction logic for CustomUnitsWindow.
    /// </summary>
    public partial class CustomUnitsWindow : Window
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="CustomUnitsWindow"/> class.
        /// </summary>
        /// <param name="controller">Controller instance.</param>
        public CustomUnitsWindow(TFCalculator controller)
        {
            InitializeComponent();

            // The lowercase member names of the anonymous object must match the binding paths in
            // the XAML exactly. Renaming one silently breaks that combo box's binding.
            DataContext = new
            {
                userUnits = controller.UserUnits,
                pressureUnits = Unit.CustomPressureUnits,
                temperatureUnits = Unit.CustomTemperatureUnits,
                densityUnits = Unit.CustomDensityUnits,
                compositionUnits = Unit.CustomCompositionUnits,
                heatCapacityUnits = Unit.CustomHeatCapacityUnits,
                enthalpyUnits = Unit.CustomEnthalpyUnits,
                percentCompositionUnits = Unit.CustomPercentCompositionUnits,
                diffusivityUnits = Unit.CustomDiffusivityUnits,
            };
        }

        private void ButtonOK_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // When the window closes, focus returns to the main window if there is one.
            Application.Current.MainWindow?.Focus();
        }
    }
}
