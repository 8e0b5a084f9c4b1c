/*
 * A tab-style button for the phase envelope view. Clicking it tells the main window's
 * phaseEnvelopeWindow to select the tab named by the button's content text. Select and Deselect
 * switch its colours and its selected flag.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ThermoFAST.WpfControls
{
    public class PhaseEnvelopeTabButton : Button
    {
        /// <summary>
        /// IsSelected is a plain field, not a dependency property, so styles and bindings cannot
        /// see it; only Select and Deselect change it.
        /// </summary>
        public bool IsSelected;
        static PhaseEnvelopeTabButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(PhaseEnvelopeTabButton), new FrameworkPropertyMetadata(typeof(PhaseEnvelopeTabButton)));
        }

        protected override void OnClick()
        {
            base.OnClick();

            String selectedTab = this.Content.ToString();
            var mainWindow = Application.Current.MainWindow as ThermoFAST.WpfViews.MainWindow;
            mainWindow.phaseEnvelopeWindow.SelectTab(selectedTab);
        }
        public void Select()
        {
            this.IsSelected = true;
            this.Foreground = Brushes.White;
            this.Background = Brushes.SteelBlue;
        }
        public void Deselect()
        {
            this.IsSelected = false;
            // ClearValue removes the local colours that Select set, so the style's default colours
            // apply again.
            this.ClearValue(Button.BackgroundProperty);
            this.ClearValue(Button.ForegroundProperty);
        }
    }
}
