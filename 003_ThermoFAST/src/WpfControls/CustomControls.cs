/*
 * Provides the app's custom WPF controls as thin subclasses whose static constructors point
 * DefaultStyleKey at their own type, so each picks up a style keyed on that type rather than on
 * its base control. Each tab button passes a key to SelectTab on a window held by the main window.
 * Its Select and Deselect pair sets white-on-steel-blue local colours, then clears them so the
 * style's colours return. InfoButton shows help text on click; its subclasses replace ShowMessage
 * to open a formula image in MathInfoWindow or to show nothing. ModelsMenuItem switches between
 * the models tab and RestoreSidePanelTab.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Microsoft.Web.WebView2.Core;
using ThermoFAST.WpfViews;
using ThermoFAST.Views;
using System.Linq;
using System.Windows.Media.TextFormatting;

namespace ThermoFAST.WpfControls
{
    /// <summary>
    /// Like every class here, it overrides DefaultStyleKey so WPF looks up a style keyed on this
    /// type; without the override it would render with the plain Button style.
    /// </summary>
    public class DownArrowButton : Button
    {
        static DownArrowButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(DownArrowButton), new FrameworkPropertyMetadata(typeof(DownArrowButton)));
        }
    }

    public class EditButton : Button
    {
        static EditButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(EditButton), new FrameworkPropertyMetadata(typeof(EditButton)));
        }
    }

    /// <summary>
    /// Tab button for the hydrate equilibrium curve window. The same click, Select and Deselect
    /// pattern repeats in the other tab buttons below.
    /// </summary>
    public class HydrateEquilibriumCurveTabButton : Button
    {
        static HydrateEquilibriumCurveTabButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(HydrateEquilibriumCurveTabButton),
                new FrameworkPropertyMetadata(typeof(HydrateEquilibriumCurveTabButton)));
        }

        /// <summary>
        /// Plain field, not a dependency property, so bindings and style triggers cannot see it;
        /// Select and Deselect keep it in step with the colours.
        /// </summary>
        public bool IsSelected = false;

        protected override void OnClick()
        {
            base.OnClick();
            // The caption text is the key passed to SelectTab, so changing a button's Content
            // changes which tab it asks for.
            string content = this.Content.ToString();
            // The cast requires Application.MainWindow to be the WpfViews.MainWindow; any other
            // main window throws InvalidCastException here.
            ThermoFAST.WpfViews.MainWindow mainWindow1 = (MainWindow)Application.Current.MainWindow;
            mainWindow1.hydrateEquilibriumCurveWindow.SelectTab(content);
        }

        /// <summary>
        /// Selected look is white text on SteelBlue, set as local values that take precedence over
        /// the style.
        /// </summary>
        public void Select()
        {
            this.IsSelected = true;
            this.Foreground = Brushes.White;
            this.Background = Brushes.SteelBlue;
        }

        public void Deselect()
        {
            this.IsSelected = false;
            // ClearValue removes the local colours so the style's own colours apply again, rather
            // than fixing new colours.
            this.ClearValue(Button.BackgroundProperty);
            this.ClearValue(Button.ForegroundProperty);
        }
    }

    /// <summary>
    /// Help button: on click it shows MessageBody in an information box titled "ThermoFAST: " plus
    /// MessageTitle.
    /// </summary>
    public class InfoButton : Button
    {
        public string MessageBody { get; set; }
        public string MessageTitle { get; set; }

        static InfoButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(InfoButton), new FrameworkPropertyMetadata(typeof(InfoButton)));
        }

        /// <summary>
        /// base.OnClick runs first, so Click handlers and any command fire before the message
        /// appears.
        /// </summary>
        protected override void OnClick()
        {
            base.OnClick();
            ShowMessage();
        }

        /// <summary>
        /// Virtual so subclasses can replace the display while keeping the click handling above.
        /// </summary>
        public virtual void ShowMessage()
        {
            // Both texts must be non-null; empty strings still produce a box.
            if (this.MessageBody != null && this.MessageTitle != null)
            {
                System.Windows.MessageBox.Show(MessageBody, "ThermoFAST: " + MessageTitle, MessageBoxButton.OK, MessageBoxImage.Information);
            }
        }
    }

    public class CustomBipSetInfoButton : InfoButton
    {
        /// <summary>
        /// Fixed texts set in the constructor, so markup needs no MessageTitle or MessageBody for
        /// this button.
        /// </summary>
        public CustomBipSetInfoButton()
        {
            MessageTitle = "Custom BIP set";
            MessageBody = "You may either save to an existing custom BIP set or create a new one.";
        }
    }

    /// <summary>
    /// Tab button for the ion trio window, using the same caption-as-key pattern.
    /// </summary>
    public class IonTrioTabButton : Button
    {

        static IonTrioTabButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(IonTrioTabButton),
                new FrameworkPropertyMetadata(typeof(IonTrioTabButton)));
        }

        public bool IsSelected = false;

        protected override void OnClick()
        {
            base.OnClick();
            string content = this.Content.ToString();
            ThermoFAST.WpfViews.MainWindow mainWindow1 = (MainWindow)Application.Current.MainWindow;
            mainWindow1.ionTrioWindow.SelectTab(content);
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
            this.ClearValue(Button.BackgroundProperty);
            this.ClearValue(Button.ForegroundProperty);
        }
    }

    /// <summary>
    /// Tab button for the ion trio curves window, using the same caption-as-key pattern.
    /// </summary>
    public class IonTrioCurvesTabButton : Button
    {
        static IonTrioCurvesTabButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(IonTrioCurvesTabButton),
                new FrameworkPropertyMetadata(typeof(IonTrioCurvesTabButton)));
        }

        public bool IsSelected = false;

        protected override void OnClick()
        {
            base.OnClick();
            string content = this.Content.ToString();
            ThermoFAST.WpfViews.MainWindow mainWindow1 = (MainWindow)Application.Current.MainWindow;
            mainWindow1.ionTrioCurvesWindow.SelectTab(content);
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
            this.ClearValue(Button.BackgroundProperty);
            this.ClearValue(Button.ForegroundProperty);
        }
    }

    public class LookupButton : InfoButton
    {
        static LookupButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(LookupButton), new FrameworkPropertyMetadata(typeof(LookupButton)));
        }

        /// <summary>
        /// Shows nothing, so a click only raises the ordinary Click event and command while keeping
        /// the InfoButton styling path.
        /// </summary>
        public override void ShowMessage()
        {
            return;
        }
    }

    /// <summary>
    /// Only its style key differs from InfoButton; the message behaviour is inherited.
    /// </summary>
    public class LargeInfoButton : InfoButton
    {
        static LargeInfoButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(LargeInfoButton), new FrameworkPropertyMetadata(typeof(LargeInfoButton)));
        }
    }

    public class LeftArrowButton : Button
    {
        static LeftArrowButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(LeftArrowButton), new FrameworkPropertyMetadata(typeof(LeftArrowButton)));
        }
    }

    /// <summary>
    /// Info button that opens a formula image instead of a text box; MessageBody is not used.
    /// </summary>
    public class MathInfoButton : InfoButton
    {
        /// <summary>
        /// Relative resource path handed to MathInfoWindow; when it is null or blank, the click
        /// does nothing.
        /// </summary>
        public string ImageResourcePath { get; set; }

        static MathInfoButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(MathInfoButton), new FrameworkPropertyMetadata(typeof(MathInfoButton)));
        }

        public override void ShowMessage()
        {
            if (string.IsNullOrWhiteSpace(this.ImageResourcePath))
            {
                return;
            }

            var mathInfoWindow = new MathInfoWindow(this.ImageResourcePath, this.MessageTitle);
            // Prefers whichever application window is active, so the dialog centres on it through
            // CenterOwner; falls back to MainWindow, and has no owner when there is no current
            // Application.
            var owner = System.Windows.Application.Current?.Windows.OfType<Window>().FirstOrDefault(window => window.IsActive)
                        ?? System.Windows.Application.Current?.MainWindow;
            if (owner is not null)
            {
                mathInfoWindow.Owner = owner;
            }

            // Modal: the click returns only after the image window closes.
            mathInfoWindow.ShowDialog();
        }
    }

    public class LargeButton : Button
    {
        static LargeButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(LargeButton), new FrameworkPropertyMetadata(typeof(LargeButton)));
        }
    }

    public class MyComboBox : ComboBox
    {
        static MyComboBox()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(MyComboBox), new FrameworkPropertyMetadata(typeof(MyComboBox)));
        }
    }

    public class MyToggleButton : System.Windows.Controls.Primitives.ToggleButton
    {
        static MyToggleButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(MyToggleButton), new FrameworkPropertyMetadata(typeof(MyToggleButton)));
        }
    }

    public class MyLabel : Label
    {
        static MyLabel()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(MyLabel), new FrameworkPropertyMetadata(typeof(MyLabel)));
        }
    }

    public class MyTextBox : TextBox
    {
        static MyTextBox()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(MyTextBox), new FrameworkPropertyMetadata(typeof(MyTextBox)));
        }
    }

    public class NewButton : Button
    {
        static NewButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(NewButton), new FrameworkPropertyMetadata(typeof(NewButton)));
        }
    }

    public class OutputText : Label
    {
        static OutputText()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(OutputText), new FrameworkPropertyMetadata(typeof(OutputText)));
        }
    }

    /// <summary>
    /// Tab button for the phase envelope data view.
    /// </summary>
    public class PhaseEnvelopeDataTabButton : Button
    {

        static PhaseEnvelopeDataTabButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(PhaseEnvelopeDataTabButton),
                new FrameworkPropertyMetadata(typeof(PhaseEnvelopeDataTabButton)));
        }

        public bool IsSelected = false;

        protected override void OnClick()
        {
            base.OnClick();
            // A string Tag takes precedence over the caption as the key, so the displayed text can
            // differ from the tab name passed to SelectDataTab.
            string content = (this.Tag as string) ?? this.Content.ToString();
            ThermoFAST.WpfViews.MainWindow mainWindow1 = (MainWindow)Application.Current.MainWindow;
            mainWindow1.phaseEnvelopeWindow.SelectDataTab(content);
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
            this.ClearValue(Button.BackgroundProperty);
            this.ClearValue(Button.ForegroundProperty);
        }
    }

    public class RightArrowButton : Button
    {
        static RightArrowButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(RightArrowButton), new FrameworkPropertyMetadata(typeof(RightArrowButton)));
        }
    }

    public class SaveButton : Button
    {
        static SaveButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(SaveButton), new FrameworkPropertyMetadata(typeof(SaveButton)));
        }
    }

    public class SaveCopyButton : Button
    {
        static SaveCopyButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(SaveCopyButton), new FrameworkPropertyMetadata(typeof(SaveCopyButton)));
        }
    }

    /// <summary>
    /// Selection-highlight button with no click behaviour of its own; SidePanelButton inherits
    /// Select and Deselect from it.
    /// </summary>
    public class SelectableButton : Button
    {
        static SelectableButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(SelectableButton),
                new FrameworkPropertyMetadata(typeof(SelectableButton)));
        }
        public bool IsSelected = false;
        public void Select()
        {
            this.IsSelected = true;
            this.Foreground = Brushes.White;
            this.Background = Brushes.SteelBlue;
        }

        public void Deselect()
        {
            this.IsSelected = false;
            this.ClearValue(Button.BackgroundProperty);
            this.ClearValue(Button.ForegroundProperty);
        }
    }

    /// <summary>
    /// Tab button for the precipitation curve window, using the same caption-as-key pattern.
    /// </summary>
    public class PrecipitationCurveTabButton : Button
    {
        static PrecipitationCurveTabButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(PrecipitationCurveTabButton),
                new FrameworkPropertyMetadata(typeof(PrecipitationCurveTabButton)));
        }

        public bool IsSelected = false;

        protected override void OnClick()
        {
            base.OnClick();
            string content = this.Content.ToString();
            ThermoFAST.WpfViews.MainWindow mainWindow1 = (MainWindow)Application.Current.MainWindow;
            mainWindow1.precipitationCurveWindow.SelectTab(content);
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
            this.ClearValue(Button.BackgroundProperty);
            this.ClearValue(Button.ForegroundProperty);
        }
    }

    /// <summary>
    /// Tab button for the solubility curve window, using the same caption-as-key pattern.
    /// </summary>
    public class SolubilityCurveTabButton : Button
    {
        static SolubilityCurveTabButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(SolubilityCurveTabButton),
                new FrameworkPropertyMetadata(typeof(SolubilityCurveTabButton)));
        }

        public bool IsSelected = false;

        protected override void OnClick()
        {
            base.OnClick();
            string content = this.Content.ToString();
            ThermoFAST.WpfViews.MainWindow mainWindow1 = (MainWindow)Application.Current.MainWindow;
            mainWindow1.solubilityCurveWindow.SelectTab(content);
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
            this.ClearValue(Button.BackgroundProperty);
            this.ClearValue(Button.ForegroundProperty);
        }
    }

    public class FreezingPropensityTabButton : Button
    {
        static FreezingPropensityTabButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(FreezingPropensityTabButton),
                new FrameworkPropertyMetadata(typeof(FreezingPropensityTabButton)));
        }

        public bool IsSelected = false;

        protected override void OnClick()
        {
            base.OnClick();
            string content = this.Content.ToString();
            ThermoFAST.WpfViews.MainWindow mainWindow1 = (MainWindow)Application.Current.MainWindow;
            // The null-conditional call makes the click do nothing while freezingPropensityWindow
            // is null, unlike the other tab buttons, which call their window directly.
            mainWindow1.freezingPropensityWindow?.SelectTab(content);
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
            this.ClearValue(Button.BackgroundProperty);
            this.ClearValue(Button.ForegroundProperty);
        }
    }

    /// <summary>
    /// Inherits the highlight pair from SelectableButton and adds only its own style key.
    /// </summary>
    public class SidePanelButton : SelectableButton
    {
        static SidePanelButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(SidePanelButton), new FrameworkPropertyMetadata(typeof(SidePanelButton)));
        }
    }

    public class SmallButton : Button
    {
        static SmallButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(SmallButton), new FrameworkPropertyMetadata(typeof(SmallButton)));
        }
    }

    /// <summary>
    /// Menu item that carries the same selected highlight as the tab buttons.
    /// </summary>
    public class ModelsMenuItem : MenuItem
    {
        static ModelsMenuItem()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ModelsMenuItem),
                new FrameworkPropertyMetadata(typeof(ModelsMenuItem)));
        }

        public bool IsSelected = false;

        public void Select()
        {
            this.IsSelected = true;
            this.Foreground = Brushes.White;
            this.Background = Brushes.SteelBlue;
        }

        public void Deselect()
        {
            this.IsSelected = false;
            // Clears MenuItem's colour properties, so the menu style's colours return.
            this.ClearValue(MenuItem.BackgroundProperty);
            this.ClearValue(MenuItem.ForegroundProperty);
        }

        protected override void OnClick()
        {
            base.OnClick();
            MainWindow mainWindow = (MainWindow)System.Windows.Application.Current.MainWindow;
            // A click while already selected calls RestoreSidePanelTab instead of reopening
            // MODELS.
            if (this.IsSelected)
            {
                mainWindow.RestoreSidePanelTab();
            }
            else
            {
                // Fluid components are refreshed before the switch only when the fluid or
                // composition panel is selected, then the MODELS tab is selected.
                if ((bool)mainWindow.buttonFluid.IsSelected || (bool)mainWindow.buttonComposition.IsSelected)
                {
                    mainWindow.UpdateFluidComponents();
                }
                mainWindow.SelectMainTab("MODELS");
            }
        }
    }

    /// <summary>
    /// Only its style key differs from Button, as with the arrow, save and new buttons in this
    /// file.
    /// </summary>
    public class TrashButton : Button
    {
        static TrashButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(TrashButton), new FrameworkPropertyMetadata(typeof(TrashButton)));
        }
    }

    public class UpArrowButton : Button
    {
        static UpArrowButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(UpArrowButton), new FrameworkPropertyMetadata(typeof(UpArrowButton)));
        }
    }
}
