/*
 * Lets the user store a tuned binary interaction parameter in the current mixture. On save, it
 * reads the two components and the optimal value from the controller's tuning calculator and
 * requires TrySetDllUserFeed to succeed. It then writes the value into either the solid-fluid or
 * the vapour-liquid cubic BIP table, chosen by the tuning data type, and refreshes that table's
 * overrides lookup. The set-view button replaces this dialog with the cubic BIP editor under the
 * same owner.
 */
using System.Windows;

namespace ThermoFAST.WpfViews
{
    public partial class BipSaveWindow : Window
    {
        private readonly TFCalculator controller;

        public BipSaveWindow(TFCalculator controller)
        {
            this.controller = controller;

            this.InitializeComponent();
            this.infoButtonBipSaveToMixture.MessageTitle = "Add to Mixture";
            this.infoButtonBipSaveToMixture.MessageBody = "If checked, the tuned binary interaction parameter will be used in the current mixture.";
        }

        private void ButtonBipSave_Click(object sender, RoutedEventArgs e)
        {
            // GetValueOrDefault treats an indeterminate checkbox as unchecked. If the box is
            // unchecked or the model is not cubic, the click does nothing and the dialog stays
            // open.
            if (this.checkBoxBipSaveToMixture.IsChecked.GetValueOrDefault() && this.controller.UserModels.FluidModel.Type == Enum.FluidModelType.Cubic)
            {
                var component1 = this.controller.TuningCalculator.Component1;
                var component2 = this.controller.TuningCalculator.Component2;
                // Only the first coefficient carries the tuned value; the other three are passed
                // as zero.
                var bip = new Bip.BipCoefficients(this.controller.TuningCalculator.OptimalBip, 0, 0, 0);

                // If this fails, the save stops before either table is touched.
                if (!this.controller.TrySetDllUserFeed())
                    return;

                if (this.controller.TuningCalculator.DataType == Tuning.DataType.SolidFluidEquilibrium)
                {
                    var oBip = this.controller.UserMixture.CubicBipSfe.Get(component1, component2);

                    // When Get returns null, nothing is written and no message is shown.
                    if (oBip != null)
                    {
                        oBip.Set(bip);
                        // Only the table that was written has its lookup refreshed, and only after
                        // Set.
                        this.controller.UserMixture.CubicBipSfe.UpdateOverridesLookup();
                    }
                }
                else
                {
                    var oBip = this.controller.UserMixture.CubicBipVle.Get(component1, component2);

                    if (oBip != null)
                    {
                        oBip.Set(bip);
                        this.controller.UserMixture.CubicBipVle.UpdateOverridesLookup();
                    }
                }
            }
        }

        private void ButtonBipSetView_Click(object sender, RoutedEventArgs e)
        {
            // Owner is read before Close so the editor can be parented to the window this dialog
            // belonged to.
            var owner = this.Owner;
            this.Close();

            CubicBipWindow window = new CubicBipWindow(this.controller) { Owner = owner };
            window.ShowDialog();
        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e)
            => this.Close();
    }
}
