/*
 * Main window of the desktop client: it wires every tab, menu and tool window to one shared
 * TFCalculator, which owns the selected components, the user mixture, the models, the units and
 * each calculator's inputs and outputs. Most edits on the Fluid, Composition and Models tabs only
 * set the mixtureChanged flag. UpdateFluidComponents later rebuilds the user mixture from the
 * selected components, just before a tab switch or before a tool window that needs current data.
 * Each Calculate handler runs its calculator, shows any queued messages, rebuilds its result grids
 * at run time and shows them only when the output is valid. Editing any input hides the results
 * again. Most tool windows are kept in fields and reused only while still loaded, and the
 * user-data methods keep the user data directory and its files in step with the in-memory lists.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using FluidModelType = ThermoFAST.Enum.FluidModelType;
using PhaseType = ThermoFAST.Enum.PhaseType;
using ThermoFAST.Flash;
using ThermoFAST.Hydrate;
using ThermoFAST.Message;
using ThermoFAST.Mixture;
using ThermoFAST.Models;
using ThermoFAST.Physical;
using ThermoFAST.Properties;
using ThermoFAST.PureFluid;
using ThermoFAST.Solid;
using ThermoFAST.Utility;
using Microsoft.Win32;
using CalculationType = ThermoFAST.Flash.CalculationType;
using SolidCalculationType = ThermoFAST.Solid.CalculationType;
using HydrateCalculationType = ThermoFAST.Hydrate.CalculationType;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Maps the upper-case names used as keys ("FLUID", "COMPOSITION", "FLASH", "SOLIDS",
        /// "HYDRATES", "MODELS") to the main tab items. The keys must match the Content strings of
        /// the side panel buttons, because SelectSidePanelTab_Click passes that text straight to
        /// SelectMainTab.
        /// </summary>
        readonly Dictionary<string, TabItem> tabControlMainLookup = new Dictionary<string, TabItem>();
        /// <summary>
        /// Same keys as the tab lookup except "MODELS", which has no side panel button and is
        /// tracked through menuModels instead.
        /// </summary>
        readonly Dictionary<string, WpfControls.SidePanelButton> sidePanelButtonLookup = new Dictionary<string, WpfControls.SidePanelButton>();
        /// <summary>
        /// Key of the side panel tab last shown. It is left unchanged while the Models tab is open,
        /// so RestoreSidePanelTab can return to it.
        /// </summary>
        string currentSidePanelButton;
        /// <summary>
        /// Mixture name captured when a custom-mixture drop-down opens. It is compared on close to
        /// decide whether the mixture must be reloaded.
        /// </summary>
        string lastMixtureSelected;

        /// <summary>
        /// Set to false in the constructor when the user data directory cannot be created. Every
        /// save, import and export control is then disabled, and the save handlers return early.
        /// </summary>
        public bool UserDataAvailable { get; } = true;

        /// <summary>
        /// True when the user data directory was new at this launch, or after all user data was
        /// deleted. While true, closing the window asks whether user settings should be kept.
        /// </summary>
        private bool createdUserDirectory;

        /// <summary>
        /// Dirty flag for the component selection, composition and model choices. Handlers only set
        /// it; UpdateFluidComponents pushes the change into the calculator and clears it.
        /// </summary>
        private bool mixtureChanged = false;

        /// <summary>
        /// Set by MenuPreferences_Click only for the length of its Close call, so that
        /// Window_Closing starts a replacement process instead of only shutting down.
        /// </summary>
        private bool restartRequested;

        /// <summary>
        /// The single calculator shared with every tool window opened from here; it is created
        /// before the licence check so later code can rely on it.
        /// </summary>
        public TFCalculator Calculator { get; }

        /// <summary>
        /// Tool windows kept between openings. Each Open helper makes a new one only when the field
        /// is null or the old window is no longer loaded. UpdateUnits and
        /// HideInvalidCalculationOutputs reach any open ones through these fields.
        /// </summary>
        private TuningView tuningView;
        private CustomUnitsWindow customUnitsWindow;
        private InhibitorCalculatorWindow inhibitorCalculatorWindow;
        private ComponentPropertiesWindow componentPropertiesWindow;
        private CustomComponentSetWindow customComponentSetWindow;
        private ModelSourcesWindow modelSourcesWindow;
        public PseudocomponentViewWindow pseudocomponentViewWindow;
        public PhaseEnvelopeWindow phaseEnvelopeWindow;
        public HydrateEquilibriumCurveWindow hydrateEquilibriumCurveWindow;
        public IonTrioWindow ionTrioWindow;
        public IonTrioCurvesWindow ionTrioCurvesWindow;
        public PrecipitationCurveWindow precipitationCurveWindow;
        public SolubilityCurveWindow solubilityCurveWindow;
        public FreezingPropensityWindow freezingPropensityWindow;
        private PhasePropertiesWindow phasePropertiesWindow;
        public EquilibriumHydrogenWindow equilibriumHydrogenWindow;
        public DiffusionWindow thermodynamicFactorWindow;
        public SelfDiffusionWindow selfDiffusionWindow;

        /// <summary>
        /// The constructor hides the window, checks the DLL licence, binds the view, loads or
        /// creates the user data directory, and then shows either the startup window or itself.
        /// </summary>
        public MainWindow()
        {
            // Don't show until confirmed there's no immediate shutdown
            Hide();

            // Starts from the App's flag, so a directory created during start-up still triggers
            // the save-settings question on close.
            createdUserDirectory = App.UserDataDirectoryCreated;
            // Two of this window's methods are handed to the calculator as callbacks. The
            // calculator can call them to refresh unit headers and to hide outputs that are no
            // longer valid.
            Calculator = new TFCalculator(TFCalculator.HostApplication.Desktop, UpdateUnits, HideInvalidCalculationOutputs);

            // Runs before InitializeComponent, so an expired licence closes the window before any
            // control is built or shown.
            if (!Dll.Wrapper.LicenceValid())
            {
                MessageBox.Show("The ThermoFAST DLL licence has expired; please contact ThermoFAST developers to renew.",
                    "ThermoFAST DLL Invalid",
                    MessageBoxButton.OK, MessageBoxImage.Error);
                // Window_Closing is attached only by InitializeComponent, so it does not run here;
                // as the application's main window, closing it ends the application
                // (ShutdownMode.OnMainWindowClose). The return stops the rest of the setup running
                // on a closing window.
                Close();
                return;
            }

            InitializeComponent();

            // An anonymous object is the binding root for the XAML. Property names such as
            // Controller, SolidsCalculator, HydratesCalculator and UserUnits are the paths used
            // there, so renaming one here silently breaks the matching bindings.
            DataContext = new
            {
                Controller = Calculator,
                ComponentSets = Calculator.ComponentSets.Items,
                Mixtures = Calculator.Mixtures.Items,
                FlashCalculator = Calculator.FlashCalculator,
                SolidsCalculator = Calculator.SolidCalculator,
                HydratesCalculator = Calculator.HydrateCalculator,
                ThermoFactorCalculator = Calculator.DiffusionCalculator,
                FlashCalculationTypes = CalculationType.Items,
                SolidCalculationTypes = SolidCalculationType.Items,
                HydrateCalculationTypes = HydrateCalculationType.Items,
                UserModels = Calculator.UserModels,
                SolidModels = SolidModel.Items,
                HydrateModels = HydrateModel.Items,
                HydrateTypes = HydrateType.Items,
                EosModels = FluidModel.Items,
                CubicEosModels = FluidModel.CubicModels,
                MixingRuleModels = MixingRuleModel.Items,
                TransportModels = TransportModel.Items,
                UserMixture = Calculator.UserMixture,
                UserUnits = Calculator.UserUnits,
                PressureUnits = Unit.CustomPressureUnits,
                TemperatureUnits = Unit.CustomTemperatureUnits,
                DensityUnits = Unit.CustomDensityUnits,
                CompositionUnits = Unit.CustomCompositionUnits,
                HeatCapacityUnits = Unit.CustomHeatCapacityUnits,
                EnthalpyUnits = Unit.CustomEnthalpyUnits,
                FlashMixtureOutput = Calculator.FlashCalculator.PhaseAmountsOutput,
                SolidsOutput = Calculator.SolidCalculator.TransitionOutput,
                HydratesPhaseCompositionOutput = Calculator.HydrateCalculator.PhaseCompositionOutput
            };

            // An existing directory means settings from an earlier run can be loaded.
            // ToggleModelsEnabled runs again because the loaded models may switch automatic
            // selection on or off.
            if (Directory.Exists(TFCalculator.UserDataDirectory))
            {
                Calculator.LoadUserData();
                ToggleModelsEnabled();
            }
            else
            {
                // Creating the directory here is what makes createdUserDirectory true, so the save
                // question is asked on the first close.
                try
                {
                    Directory.CreateDirectory(TFCalculator.UserDataDirectory);
                    createdUserDirectory = true;
                }
                catch
                {
                    // A failure is only a warning. The application keeps running with
                    // UserDataAvailable false, and InitializeControls disables every control that
                    // writes user data.
                    MessageBox.Show("Failed to create local directory " + TFCalculator.UserDataDirectory +
                                    ". User settings will not be saved.", "ThermoFAST",
                                    MessageBoxButton.OK, MessageBoxImage.Warning);

                    UserDataAvailable = false;
                }
            }

            // Must come after the user data has loaded, since InitializeControls reads the loaded
            // models and mixture to set which controls are enabled.
            InitializeControls();
            InitializeDataViews();

            // When the disclaimer is due, a StartupWindow is opened with the calculator and this
            // window stays hidden. Otherwise it is shown at once.
            if (Calculator.ShowDisclaimer)
            {
                var dialog = new StartupWindow(Calculator);
                dialog.Show();
            }
            else
            {
                Show();
            }
        }

        /// <summary>
        /// Sets labels and the initial tab, hides the tab strip, and sets every button and input
        /// row to match the loaded state.
        /// </summary>
        private void InitializeControls()
        {
            Title = Info.DesktopTitleWithVersion;

            // The unit-set menu headers come from the UnitSet names, and SI field units start
            // checked.
            menuUnitsSIField.Header = UnitSet.SIFieldUnits;
            menuUnitsSIAcademic.Header = UnitSet.SIAcademicUnits;
            menuUnitsUSFieldMolar.Header = UnitSet.USFieldMolarUnits;
            menuUnitsUSFieldMass.Header = UnitSet.USFieldMassUnits;
            menuUnitsSIField.IsChecked = true;

            // Collapsing every tab item container hides the tab headers. The side panel buttons
            // and the Models menu become the only way to move between tabs.
            Style containerStyle = new Style();
            containerStyle.Setters.Add(new Setter(UIElement.VisibilityProperty, Visibility.Collapsed));

            tabControlMain.ItemContainerStyle = containerStyle;
            tabControlMainLookup.Add("FLUID", tabFluid);
            tabControlMainLookup.Add("COMPOSITION", tabComposition);
            tabControlMainLookup.Add("FLASH", tabFlash);
            tabControlMainLookup.Add("SOLIDS", tabSolids);
            tabControlMainLookup.Add("HYDRATES", tabHydrates);
            tabControlMainLookup.Add("MODELS", tabModels);

            // The keys added here must equal the Content of the matching SidePanelButton in the
            // XAML.
            sidePanelButtonLookup.Add("FLUID", buttonFluid);
            sidePanelButtonLookup.Add("COMPOSITION", buttonComposition);
            sidePanelButtonLookup.Add("FLASH", buttonFlash);
            sidePanelButtonLookup.Add("SOLIDS", buttonSolids);
            sidePanelButtonLookup.Add("HYDRATES", buttonHydrates);
            // These three lines must stay together, because SelectMainTab returns early when the
            // target tab is already selected and would then never set the button state.
            currentSidePanelButton = "FLUID";
            buttonFluid.Select();
            tabFluid.IsSelected = true;

            // ToggleHydratesTextBoxesEnabled, called at the end of this method, sets the hydrate
            // text boxes again from the current calculation type.
            textBoxHydratesTemperature.IsReadOnly = true;

            // Without a user data directory, nothing that saves, imports or exports user files may
            // be used; the Mixing Rule button is disabled in this case too.
            if (!UserDataAvailable)
            {
                menuDeleteUserData.IsEnabled = false;
                menuSave.IsEnabled = false;
                menuSaveAs.IsEnabled = false;
                menuImportMixture.IsEnabled = false;
                menuExportJson.IsEnabled = false;
                buttonMixingRule.IsEnabled = false;
                buttonMixtureSave.IsEnabled = false;
                buttonMixtureSaveAs.IsEnabled = false;
                buttonModelsSave.IsEnabled = false;
                menuUnitsSaveAsDefault.IsEnabled = false;
            }

            // The toggles read the calculator's current state, so they must run after any user
            // data has loaded. Flash and hydrate text boxes start in their no-result state.
            ToggleMixtureControls();
            ToggleComponentSetButtons();
            InitializeInfoButtons();
            ToggleModelsEnabled();
            ToggleEcsBipButtonVisibility();
            ToggleSolidInputsVisibility();
            ToggleFlashTextBoxesEnabled(false);
            ToggleHydratesTextBoxesEnabled(false);
        }

        /// <summary>
        /// Points each grid at its calculator's item collection once. Later runs refill those
        /// collections, and only the column sets are rebuilt after a calculation.
        /// </summary>
        private void InitializeDataViews()
        {
            //Composition tab
            //User fills in flowrates
            dataGridComposition.ItemsSource = Calculator.UserMixture.Items;
            
            //Flash tab
            //DataSource bindings are to single objects; need to dynamically assign column bindings
            gridFlashOutput.Visibility = Visibility.Hidden;
            dataGridFlashMixtureResults.ItemsSource = Calculator.FlashCalculator.PhaseAmountsOutput.Items;
            dataGridFlashComponentResults.ItemsSource = Calculator.FlashCalculator.PhaseCompositionOutput.Items;
            dataGridFlashFugacityCoefficients.ItemsSource = Calculator.FlashCalculator.FugacityOutput.Items;
            dataGridFlashPhaseProperties.ItemsSource = Calculator.FlashCalculator.PhasePropertiesOutput.Items;
            dataGridFlashHydrateProperties.ItemsSource = Calculator.FlashCalculator.HydratePropertiesOutput.Items;

            //Solids tab
            //User selection from dropdown
            gridSolidsOutput.Visibility = Visibility.Hidden;
            dataGridSolidsTransitions.ItemsSource = Calculator.SolidCalculator.TransitionOutput.Items;

            //Hydrates Tab
            //User selection from dropdown
            gridHydratesOutput.Visibility = Visibility.Hidden;
            // All result grids start hidden until a calculation succeeds.
            dataGridHydratePhaseComposition.ItemsSource = Calculator.HydrateCalculator.PhaseCompositionOutput.Items;
            dataGridHydrateProperties.ItemsSource = Calculator.HydrateCalculator.HydratePropertiesOutput.Items;
            dataGridHydratePhaseProperties.ItemsSource = Calculator.HydrateCalculator.PhasePropertiesOutput.Items;
            // With no columns built yet, this call changes nothing; it only takes effect once the
            // fugacity table has columns.
            RefreshDataGridHeaders();
        }

        /// <summary>
        /// Fills the fixed title and body text of the info buttons that have no click handler of
        /// their own.
        /// </summary>
        private void InitializeInfoButtons()
        {
            // Models Tab
            infoButtonUseLegacyVB.MessageTitle = "Use Legacy Code";
            infoButtonUseLegacyVB.MessageBody = "The algorithms in ThermoFAST are under continuous development to improve accuracy and performance. Occasionally, however, it may be desirable to use the algorithms from the original version of ThermoFAST." +
                Environment.NewLine + Environment.NewLine +
                "Check this box to use original ThermoFAST algorithms where possible.";

            infoButtonModelSelection.MessageTitle = "Selecting Models";
            infoButtonModelSelection.MessageBody = "When this box is checked, ThermoFAST will automatically select the most appropriate model settings based on the fluid components." +
                Environment.NewLine + Environment.NewLine +
                "Uncheck this box to enable manual model selection.";

            //Mixture selection info button
            const string infoHeader = "What does this mean?";
            // Both custom-mixture info buttons share this text, which includes the actual user
            // data directory path.
            string infoBody = "User can save a custom fluid with various mixture compositions on the 'Composition' tab. The saved fluid will appear in this dropdown menu." +
                Environment.NewLine + Environment.NewLine + "By default ThermoFAST saves fluids to a sub-folder in the following location:" + Environment.NewLine + Environment.NewLine + TFCalculator.UserDataDirectory;
            infoButtonFluidCustomMixture.MessageTitle = infoHeader;
            infoButtonFluidCustomMixture.MessageBody = infoBody;
            infoButtonCompositionCustomMixture.MessageTitle = infoHeader;
            infoButtonCompositionCustomMixture.MessageBody = infoBody;
            infoButtonComponentSet.MessageTitle = "Component Sets";
            infoButtonComponentSet.MessageBody = "ThermoFAST supports three types of component sets: built-in components, pseudocomponents, and user-defined components.\n\nBuilt-in components are organized as a single component set with multiple, non-mutually exclusive, filters which allow certain subsets to be viewed.\n\nA given mixture may include components from more than one component set.";
        }

        /// <summary>
        /// Public so the calculator can call it back. It refreshes this window's headers and tells
        /// every open tool window that has unit-dependent output to refresh.
        /// </summary>
        public void UpdateUnits()
        {
            RefreshDataGridHeaders();

            // The null-conditional calls skip windows that have never been opened. A window that
            // was opened and closed still receives the call.
            tuningView?.RefreshDataGridHeaders();
            hydrateEquilibriumCurveWindow?.UpdateUnits();
            equilibriumHydrogenWindow?.UpdateUnits();
            precipitationCurveWindow?.UpdateUnits();
            solubilityCurveWindow?.UpdateUnits();
            freezingPropensityWindow?.UpdateUnits();
            phasePropertiesWindow?.UpdateUnits();
        }

        /// <summary>
        /// Only the fugacity grid has a unit-dependent header held here. The header is set only
        /// when the column exists, so the call is harmless before the first flash run.
        /// </summary>
        private void RefreshDataGridHeaders()
        {
            if (dataGridFlashFugacityCoefficients.Columns.Count > 1)
            {
                // Column 1 is the total fugacity column made by PopulateFlashFugacityTable. A
                // rebuild resets its header, so this must run after each rebuild.
                dataGridFlashFugacityCoefficients.Columns[1].Header = Calculator.UserUnits.FugacityHeader;
            }
        }

        /// <summary>
        /// Switches the visible tab and moves the selected state between the side panel buttons and
        /// the Models menu. Only one of them is marked selected at a time.
        /// </summary>
        public void SelectMainTab(string newTabName)
        {
            // Show selected tab
            TabItem item = null;
            // An unknown key throws instead of being ignored, so a mismatch between a button's
            // Content and the lookup shows up at once.
            if (tabControlMainLookup.ContainsKey(newTabName))
            {
                item = tabControlMainLookup[newTabName];
            }
            else
            {
                throw new Exception("Tab " + newTabName + " not found!");
            }

            // Re-selecting the current tab leaves the button state and focus unchanged.
            if (item.IsSelected)
            {
                return;
            }

            // For the Models tab the current side button is deselected but currentSidePanelButton
            // is kept, so RestoreSidePanelTab can go back to it.
            item.IsSelected = true;
            if (newTabName == "MODELS")
            {
                sidePanelButtonLookup[currentSidePanelButton].Deselect();
                menuModels.Select();
            }
            else
            {
                // When leaving the Models tab, only the menu is deselected, because the side
                // button was already deselected on entry.
                if (menuModels.IsSelected)
                {
                    menuModels.Deselect();
                }
                else
                {
                    sidePanelButtonLookup[currentSidePanelButton].Deselect();
                }

                // Any key other than "MODELS" must also be in sidePanelButtonLookup, or this
                // indexer throws.
                sidePanelButtonLookup[newTabName].Select();
                currentSidePanelButton = newTabName;
            }

            // On entry to the Flash tab, focus goes to the pressure box for BubbleP and DewP and
            // to the temperature box for every other type, with its text selected for overtyping.
            if (newTabName == "FLASH")
            {
                // Start from first emtpy input field
                CalculationType t = Calculator.FlashCalculator.CalculationType;
                if (t == CalculationType.BubbleP || t == CalculationType.DewP)
                {
                    textBoxFlashPressure.Focus();
                    textBoxFlashPressure.SelectAll();
                }
                else
                {
                    textBoxFlashTemperature.Focus();
                    textBoxFlashTemperature.SelectAll();
                }
            }
        }

        /// <summary>
        /// Returns to the last side panel tab, for callers that left the Models tab.
        /// </summary>
        public void RestoreSidePanelTab()
        {
            SelectMainTab(currentSidePanelButton);
        }

        /// <summary>
        /// Pushes pending component and model edits into the calculator. It does nothing unless
        /// mixtureChanged is set, so it can be called freely before any tab switch or tool window.
        /// </summary>
        public void UpdateFluidComponents()
        {
            if (mixtureChanged)
            {
                // Rebuilds the user mixture from the selected-component list; any messages the
                // calculator queued are then shown.
                Calculator.UpdateUserMixtureFromSelectedComponents();
                Misc.ProcessMessages(Calculator.Messages);
                // A changed mixture can make earlier results invalid, so stale output grids and
                // open tool windows are hidden here.
                HideInvalidCalculationOutputs();

                ToggleEnabledButtons();
                ToggleSolidInputsVisibility();

                // Cleared last, so an exception in the steps above leaves the flag set and the
                // rebuild is tried again next time.
                mixtureChanged = false;
            }
        }

        /// <summary>
        /// Enables each tool button and menu from the selected components and the composition
        /// total. The optional argument lets a caller pass a total that has not yet reached the
        /// mixture.
        /// </summary>
        private void ToggleEnabledButtons(double tw = double.NaN)
        {
            // NaN marks "no override", in which case the mixture's own total is used.
            // CellEditEnding passes its back-calculated total because the edited weight is not
            // committed yet.
            double totalWeight = double.IsNaN(tw) ? Calculator.UserMixture.TotalWeight : tw;
            var mix = Calculator.UserMixture;
            bool haveComponents = Calculator.SelectedComponents.Items.Count > 0;
            // Diffusion needs one to three selected components. For example, four selected
            // components disable it even when a composition is set.
            bool allowDiffusion = haveComponents && Calculator.SelectedComponents.Items.Count <= 3;
            // Phase envelope, solids curves, freezing propensity and phase properties need at
            // least one component and a positive total weight. An all-zero composition disables
            // them.
            bool allowPhaseEnvelope = haveComponents && totalWeight > 0;
            // Hydrate curve and inhibitor tools depend only on water being present in the user
            // mixture, not on the total weight.
            bool containsWater = mix.ContainsWater;

            buttonViewPhaseEnvelope.IsEnabled = allowPhaseEnvelope;
            menuPhaseEnvelopeCalculator.IsEnabled = allowPhaseEnvelope;
            menuThermodynamicFactorCalculator.IsEnabled = allowDiffusion && allowPhaseEnvelope;
            buttonDiffusionCalculation.IsEnabled = allowDiffusion && allowPhaseEnvelope;
            buttonViewHydrateEquilibriumCurve.IsEnabled = containsWater;
            menuHydrateEquilibriumCurve.IsEnabled = containsWater;
            buttonInhibitorCalculator.IsEnabled = containsWater;
            menuInhibitorCalculator.IsEnabled = containsWater;
            buttonViewPrecipitationCurve.IsEnabled = allowPhaseEnvelope;
            buttonViewSolubilityCurve.IsEnabled = allowPhaseEnvelope;
            buttonViewFreezingPropensity.IsEnabled = allowPhaseEnvelope;
            menuSolidPrecipitationCurve.IsEnabled = allowPhaseEnvelope;
            menuSolubilityCurve.IsEnabled = allowPhaseEnvelope;
            menuFreezingPropensityCalculator.IsEnabled = allowPhaseEnvelope;
            menuPhaseProperties.IsEnabled = allowPhaseEnvelope;
            buttonViewComponentProperties.IsEnabled = haveComponents;
            menuComponentPropertiesViewer.IsEnabled = haveComponents;
            menuModelSources.IsEnabled = haveComponents;

            // Selection changes can change automatic model choices and the transport model, so
            // those controls are refreshed too.
            ToggleModelsEnabled();
            ToggleEcsBipButtonVisibility();
        }

        /// <summary>
        /// Hides the normalisation controls for an empty mixture. Otherwise it shows them and
        /// recomputes the status from the mixture total.
        /// </summary>
        private void ToggleNormalisationVisible()
        {
            if (Calculator.UserMixture.Count == 0)
            {
                buttonCompositionNormalise.IsEnabled = false;
                buttonCompositionClearAll.IsEnabled = false;
                gridNormalisedStatus.Visibility = Visibility.Hidden;
            }
            else
            {
                buttonCompositionNormalise.IsEnabled = true;
                buttonCompositionClearAll.IsEnabled = true;
                gridNormalisedStatus.Visibility = Visibility.Visible;

                SetNormalisedStatus(Calculator.UserMixture.TotalWeight);
            }
        }

        /// <summary>
        /// Passed to the calculator as a callback. Each output is hidden only when its calculator
        /// reports it invalid. Tool windows are touched only when they exist and are still loaded.
        /// </summary>
        private void HideInvalidCalculationOutputs()
        {
            if (!Calculator.FlashCalculator.OutputValid)
            {
                gridFlashOutput.Visibility = Visibility.Hidden;
            }

            if (!Calculator.SolidCalculator.OutputValid)
            {
                gridSolidsOutput.Visibility = Visibility.Hidden;
            }

            if (!Calculator.HydrateCalculator.OutputValid)
            {
                gridHydratesOutput.Visibility = Visibility.Hidden;
            }

            // The curve windows hide their own outputs through HideOutputs; other tool windows are
            // not checked here.
            if (!Calculator.PhaseEnvelopeCalculator.OutputValid && phaseEnvelopeWindow != null && phaseEnvelopeWindow.IsLoaded)
            {
                phaseEnvelopeWindow.HideOutputs();
            }

            if (!Calculator.HydrateEquilibriumCurveCalculator.OutputValid && hydrateEquilibriumCurveWindow != null && hydrateEquilibriumCurveWindow.IsLoaded)
            {
                hydrateEquilibriumCurveWindow.HideOutputs();
            }

            if (!Calculator.PrecipitationCurveCalculator.OutputValid && precipitationCurveWindow != null && precipitationCurveWindow.IsLoaded)
            {
                precipitationCurveWindow.HideOutputs();
            }

            if (!Calculator.SolubilityCurveCalculator.OutputValid && solubilityCurveWindow != null && solubilityCurveWindow.IsLoaded)
            {
                solubilityCurveWindow.HideOutputs();
            }
        }

        /// <summary>
        /// Empties the selected-component list and the pseudocomponent calculator, then rebuilds
        /// the available list.
        /// </summary>
        private void ClearFluidsTab()
        {
            // Refresh mixture display
            if (Calculator.SelectedComponents.Items.Count > 0)
            {
                Calculator.SelectedComponents.Items.Clear();
                Calculator.PseudocomponentsCalculator.Clear();
                Calculator.RefreshAvailableComponents();
                // UpdateFluidComponents acts only when mixtureChanged is already set. Callers that
                // need the mixture rebuilt, such as ButtonFluidClearAll_Click, set the flag as
                // well.
                UpdateFluidComponents();
            }

            // Runs even when nothing was selected, so the Save and Delete buttons always match the
            // current mixture name.
            ToggleMixtureControls();
        }

        /// <summary>
        /// Resets the calculator first, so the tab-clearing steps read the reset state, then
        /// returns to the Fluid tab.
        /// </summary>
        private void Reset()
        {
            Calculator.Reset();
            ClearAllTabs();
            SelectMainTab("FLUID");
        }

        /// <summary>
        /// Treats a total within 1e-10 of either 1 or 100 as normalised, covering fractions and
        /// percentages. For example 0.99999999999995 shows NORMALISED, while 99.5 or 0 shows NOT
        /// NORMALISED.
        /// </summary>
        private void SetNormalisedStatus(double total)
        {
            if (Math.Abs(total - 1) < 1e-10 || Math.Abs(total - 100) < 1e-10)
            {
                textBlockNormalisedStatus.Text = "NORMALISED";
                textBlockNormalisedStatus.Background = Brushes.DarkGreen;
            }
            else
            {
                textBlockNormalisedStatus.Text = "NOT NORMALISED";
                textBlockNormalisedStatus.Background = Brushes.Red;
            }
        }

        /// <summary>
        /// Shows only the extra input rows the chosen flash type needs. Pressure and temperature
        /// become read-only outputs when the type computes them, and those boxes are enabled only
        /// once there is a result to display.
        /// </summary>
        private void ToggleFlashTextBoxesEnabled(bool haveResult)
        {
            CalculationType t = Calculator.FlashCalculator.CalculationType;

            // Quality appears for PQ and TQ, enthalpy for PH, internal energy for UD, entropy for
            // PS, and density for TD and UD.
            rowFlashInputQuality.Visibility = (t == CalculationType.FlashPQ || t == CalculationType.FlashTQ) ? Visibility.Visible : Visibility.Collapsed;
            rowFlashInputEnthalpy.Visibility = (t == CalculationType.FlashPH) ? Visibility.Visible : Visibility.Collapsed;
            rowFlashInputInternalEnergy.Visibility = (t == CalculationType.FlashUD) ? Visibility.Visible : Visibility.Collapsed;
            rowFlashInputEntropy.Visibility = (t == CalculationType.FlashPS) ? Visibility.Visible : Visibility.Collapsed;
            rowFlashInputDensity.Visibility = (t == CalculationType.FlashTD || t == CalculationType.FlashUD) ? Visibility.Visible : Visibility.Collapsed;

            // UD computes both pressure and temperature, so both boxes are read-only. They stay
            // greyed out until a run succeeds.
            if (t == CalculationType.FlashUD)
            {
                textBoxFlashPressure.IsReadOnly = true;
                textBoxFlashPressure.IsEnabled = haveResult;
                textBoxFlashTemperature.IsReadOnly = true;
                textBoxFlashTemperature.IsEnabled = haveResult;
            }
            else if (t == CalculationType.BubbleT || t == CalculationType.DewT || t == CalculationType.FlashPH || t == CalculationType.FlashPS || t == CalculationType.FlashPQ)
            {
                // Branch for BubbleT, DewT, PH, PS and PQ: pressure is an input and temperature is
                // a computed output.
                textBoxFlashPressure.IsReadOnly = false;
                textBoxFlashPressure.IsEnabled = true;
                textBoxFlashTemperature.IsReadOnly = true;
                textBoxFlashTemperature.IsEnabled = haveResult;
            }
            else if (t == CalculationType.BubbleP || t == CalculationType.DewP || t == CalculationType.FlashTD || t == CalculationType.FlashTQ)
            {
                // Branch for BubbleP, DewP, TD and TQ: temperature is an input and pressure is a
                // computed output.
                textBoxFlashPressure.IsReadOnly = true;
                textBoxFlashPressure.IsEnabled = haveResult;
                textBoxFlashTemperature.IsReadOnly = false;
                textBoxFlashTemperature.IsEnabled = true;
            }
            else
            {
                // Any other type, such as FlashPT, takes both pressure and temperature as inputs.
                textBoxFlashPressure.IsReadOnly = false;
                textBoxFlashPressure.IsEnabled = true;
                textBoxFlashTemperature.IsReadOnly = false;
                textBoxFlashTemperature.IsEnabled = true;
            }
        }

        /// <summary>
        /// Re-runs the flash only when a valid result already exists, so a changed choice does not
        /// leave old numbers on screen. Without a prior result it does nothing.
        /// </summary>
        private void ComboBoxFlashSolvent_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // If results are available, recalculate on hydrate phase selection change
            if (Calculator.FlashCalculator.OutputValid)
            {
                // A failed re-run hides the output grid. A successful one keeps it showing and
                // refills its collections in place.
                Calculator.FlashCalculator.Run();
                var haveResult = Calculator.FlashCalculator.OutputValid;
                if (!haveResult)
                {
                    gridFlashOutput.Visibility = Visibility.Hidden;
                }

                // The hydrate properties tab is shown only when the re-run produced hydrate rows.
                tabItemFlashHydrateProperties.Visibility = Calculator.FlashCalculator.HydratePropertiesOutput.Items.Count > 0 ? Visibility.Visible : Visibility.Hidden;
                Misc.ProcessMessages(Calculator.Messages);
            }
        }

        /// <summary>
        /// TMeltGivenP takes pressure and computes temperature; every other hydrate type takes
        /// temperature and computes pressure. The computed box is enabled only once a result
        /// exists.
        /// </summary>
        private void ToggleHydratesTextBoxesEnabled(bool haveResult)
        {
            if (Calculator.HydrateCalculator.CalculationType == HydrateCalculationType.TMeltGivenP)
            {
                textBoxHydratesPressure.IsReadOnly = false;
                textBoxHydratesPressure.IsEnabled = true;
                textBoxHydratesTemperature.IsReadOnly = true;
                textBoxHydratesTemperature.IsEnabled = haveResult;
            }
            else
            {
                textBoxHydratesPressure.IsReadOnly = true;
                textBoxHydratesPressure.IsEnabled = haveResult;
                textBoxHydratesTemperature.IsReadOnly = false;
                textBoxHydratesTemperature.IsEnabled = true;
            }
        }

        /// <summary>
        /// Clears solids results and calculator state through the calculator's own Clear, and
        /// leaves the mixture alone.
        /// </summary>
        private void ClearSolidsTab()
        {
            // Clear all results
            // Won't clear the mixture, since the input pressure should be pre-filled with the operating pressure, if user wants to continue using the old mixture
            // Mixture can be cleared on the Fluid tab
            HideSolidOutputs();
            Calculator.SolidCalculator.Clear();
        }

        /// <summary>
        /// Hides hydrate output and resets the text boxes before the calculator is cleared.
        /// </summary>
        private void ClearHydratesTab()
        {
            // Refresh mixture display
            gridHydratesOutput.Visibility = Visibility.Hidden;
            ToggleHydratesTextBoxesEnabled(false);
            Calculator.HydrateCalculator.Clear();
        }

        /// <summary>
        /// With automatic model selection on, the manual model drop-downs on the Models tab are
        /// disabled. The solid and hydrate drop-downs on the calculation tabs stay enabled, and
        /// changing them switches automatic selection off.
        /// </summary>
        private void ToggleModelsEnabled()
        {
            bool enable = !Calculator.UserModels.AutomaticModelSelection;

            comboBoxEosModel.IsEnabled = enable;
            comboBoxSolidModel.IsEnabled = enable;
            comboBoxHydrateModel.IsEnabled = enable;
            comboBoxHydrateType.IsEnabled = enable;
            comboBoxTransportModel.IsEnabled = enable;
        }

        /// <summary>
        /// The default mixture cannot be saved over or deleted, so Save and both delete buttons are
        /// disabled for it. Save As stays available.
        /// </summary>
        private void ToggleMixtureControls()
        {
            bool default1 = Calculator.CustomMixture == MixtureList.DefaultMixture;
            menuSave.IsEnabled = !default1;
            buttonMixtureSave.IsEnabled = !default1;
            buttonMixtureDelete.IsEnabled = !default1;
            buttonFluidMixtureDelete.IsEnabled = !default1;
        }

        /// <summary>
        /// Built-in component sets are read-only; edit and delete are enabled only for
        /// pseudocomponent and custom sets.
        /// </summary>
        private void ToggleComponentSetButtons()
        {
            bool editable = !(Calculator.ComponentSet is BuiltinComponentSet);
            buttonComponentSetEdit.IsEnabled = editable;
            buttonComponentSetDelete.IsEnabled = editable;
        }

        /// <summary>
        /// ECS BIPs are only relevant when using the ECS model
        /// </summary>
        public void ToggleEcsBipButtonVisibility()
        {
            // Collapsed rather than hidden, so the button row takes no space when another
            // transport model is chosen.
            rowButtonEcsBips.Visibility = Calculator.UserModels.TransportModel == TransportModel.ExtendedCorrespondingStates ? Visibility.Visible : Visibility.Collapsed;
        }

        // ReSharper disable once InconsistentNaming
        public void RefreshPseudocomponentSets(string pseudocomponentSetName)
        {
            // Reloads pseudocomponent sets from disk and reselects the set by name. The combo box
            // then points at the reloaded object, not the old one.
            Calculator.ComponentSets.LoadPseudocomponentSets();
            Calculator.ComponentSet = Calculator.ComponentSets.FromName(pseudocomponentSetName);
            ToggleComponentSetButtons();

            // If there is the current user mixture, then ask to refresh it in case it uses edited pseudocomponents
            if (Calculator.UserMixture.ContainsComponentSetMember(pseudocomponentSetName))
            {
                // Asks only when the current mixture holds a member of that set. Answering Yes
                // refreshes component data from the reloaded set; any other answer keeps the old
                // data in the mixture.
                var result = Misc.ProcessMessage(new PseudocomponentsModified());
                if (result == MessageBoxResult.Yes)
                {
                    Calculator.UserMixture.RefreshComponentData();
                }
            }
        }

        /// <summary>
        /// Saving the default mixture falls through to Save As, so it is never overwritten.
        /// </summary>
        private void CustomMixtureSave()
        {
            if (Calculator.CustomMixture == MixtureList.DefaultMixture)
            {
                CustomMixtureSaveAs();
            }
            else
            {
                // A named mixture is written to its file in the custom fluids folder. For example,
                // mixture "Gas A" goes to "Gas A.json" in that folder.
                string fileName = Path.Combine(TFCalculator.CustomFluidsDirectory, Calculator.CustomMixture + ".json");
                Calculator.UserMixture.Save(fileName);
            }
        }

        /// <summary>
        /// Lets the user pick a new mixture name through a save dialog restricted to the custom
        /// fluids folder; the chosen file name, without extension, becomes the name.
        /// </summary>
        private void CustomMixtureSaveAs()
        {
            bool directoryCreated = false;
            // Tracks whether the folder was created by this call, so it can be removed again if
            // the save is cancelled or refused.
            if (!Directory.Exists(TFCalculator.CustomFluidsDirectory))
            {
                Directory.CreateDirectory(TFCalculator.CustomFluidsDirectory);
                directoryCreated = true;
            }

            // The suggested name comes from Mixtures.GetDefaultName, placed in the custom fluids
            // folder.
            string defaultFileName = Path.Combine(TFCalculator.CustomFluidsDirectory, Calculator.Mixtures.GetDefaultName() + ".json");
            var dialog = new SaveFileDialog
            {
                InitialDirectory = TFCalculator.CustomFluidsDirectory,
                FileName = defaultFileName,
                DefaultExt = ".json",
                Filter = "JSON documents (.json)|*.json"
            };

            // ReSharper disable once PossibleInvalidOperationException
            if ((bool)dialog.ShowDialog())
            {
                // The chosen folder must equal the custom fluids folder, compared
                // case-insensitively on full paths, because mixtures are listed only from that
                // folder.
                if (!string.Equals(Path.GetDirectoryName(Path.GetFullPath(dialog.FileName)), TFCalculator.CustomFluidsDirectory, StringComparison.OrdinalIgnoreCase))
                {
                    MessageBox.Show("The file must be saved in:\n" + TFCalculator.CustomFluidsDirectory, "Invalid location", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    // The folder made by this call is still empty here, so the non-recursive
                    // Delete can remove it.
                    if (directoryCreated)
                    {
                        Directory.Delete(TFCalculator.CustomFluidsDirectory);
                    }

                    return;
                }

                // The file name without ".json" becomes the mixture name, and the calculator
                // writes the file. The toggle then enables Save and Delete, because the mixture is
                // no longer the default one.
                string newMixtureName = Path.GetFileNameWithoutExtension(dialog.FileName);
                Calculator.SaveMixture(newMixtureName);
                ToggleMixtureControls();
            }
            else if (directoryCreated)
            {
                // Cancelling the dialog also removes a folder made only for this dialog.
                Directory.Delete(TFCalculator.CustomFluidsDirectory);
            }
        }

        /// <summary>
        /// Exports the current case as JSON through a save dialog. Without an argument the user
        /// data directory is used; the CAPE-OPEN menu passes its own folder.
        /// </summary>
        private void ExportJson(string dir = null)
        {
            // Missing folders are created without asking, so the dialog always opens in a real
            // directory.
            var directory = dir ?? TFCalculator.UserDataDirectory;

            // Make up a name for the file
            if (!Directory.Exists(directory))
            {
                Directory.CreateDirectory(directory);
            }

            // Suggests the first unused name "Custom Mixture N.json", with N counting up from 1.
            // If files 1 and 2 exist, the dialog suggests "Custom Mixture 3.json".
            var counter = 0;
            string fileName;
            do
            {
                counter++;
                fileName = Path.Combine(directory, "Custom Mixture " + counter + ".json");
            } while (File.Exists(fileName));

            var dialog = new Microsoft.Win32.SaveFileDialog
            {
                InitialDirectory = directory,
                FileName = fileName,
                DefaultExt = ".json",
                Filter = "JSON documents (.json)|*.json"
            };

            // ReSharper disable once PossibleInvalidOperationException
            if ((bool)dialog.ShowDialog())
            {
                // The calculator writes the file and queues any messages, which are shown straight
                // after.
                Calculator.ExportJson(dialog.FileName);
                Misc.ProcessMessages(Calculator.Messages);
            }
        }

        /// <summary>
        /// Clears all four calculation tabs in a fixed order; the Fluid tab comes first so the
        /// other tabs clear against an empty selection.
        /// </summary>
        private void ClearAllTabs()
        {
            ClearFluidsTab();
            ClearFlashTab();
            ClearSolidsTab();
            ClearHydratesTab();
        }

        /// <summary>
        /// Shows the temperature and solute rows only for solubility calculations. The solubility
        /// row is hidden until a solubility run succeeds.
        /// </summary>
        private void ToggleSolidInputsVisibility()
        {
            var calculator = Calculator.SolidCalculator;

            if (calculator.CalculationType == SolidCalculationType.SolubilityGivenPT)
            {
                rowSolidInputTemperature.Visibility = Visibility.Visible;
                rowSolidSolute.Visibility = Visibility.Visible;

                // Both solubility results are reset to NaN and the grid hidden, so switching into
                // this type never shows an old figure.
                calculator.MolarSolubility = double.NaN;
                calculator.MassSolubility = double.NaN;

                gridSolidsOutput.Visibility = Visibility.Hidden;
            }
            else
            {
                // Other calculation types take pressure only, so the temperature, solute and
                // solubility rows are collapsed.
                rowSolidInputTemperature.Visibility = Visibility.Collapsed;
                rowSolidSolute.Visibility = Visibility.Collapsed;
                rowSolidSolubility.Visibility = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Hides both kinds of solids output: the transitions grid and the single solubility row.
        /// </summary>
        private void HideSolidOutputs()
        {
            gridSolidsOutput.Visibility = Visibility.Hidden;
            // Hidden keeps the row's space in the layout, unlike the Collapsed used by
            // ToggleSolidInputsVisibility.
            rowSolidSolubility.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// Opens the component properties viewer for the current selection. Pending edits are
        /// pushed first, and the DLL must accept the user feed before the tables are built.
        /// </summary>
        private void OpenComponentPropertiesWindow()
        {
            if (componentPropertiesWindow == null || !componentPropertiesWindow.IsLoaded)
            {
                UpdateFluidComponents();

                // If the calculator cannot set the DLL user feed, its queued messages are shown
                // and no window opens.
                if (!Calculator.TrySetDllUserFeed())
                {
                    Misc.ProcessMessages(Calculator.Messages);
                    return;
                }

                // The per-component tables are filled before the window is built, so it opens with
                // current data.
                Calculator.UserMixture.PopulateComponentTables();
                componentPropertiesWindow = new ComponentPropertiesWindow(Calculator)
                {
                    Owner = this,
                    Width = ActualWidth,
                    Height = ActualHeight,
                    WindowStartupLocation = WindowStartupLocation.CenterOwner
                };
                componentPropertiesWindow.ShowDialog();
            }

            componentPropertiesWindow.Focus();
        }

        /// <summary>
        /// A null set opens the window to create a new custom set; a non-null set opens it for
        /// editing. When the modal dialog returns, the edit and delete buttons are refreshed, since
        /// the chosen set may have changed.
        /// </summary>
        private void OpenCustomComponentSetWindow(CustomComponentSet componentSet = null)
        {
            if (customComponentSetWindow == null || !customComponentSetWindow.IsLoaded)
            {
                customComponentSetWindow = new CustomComponentSetWindow(Calculator, componentSet);
                customComponentSetWindow.ShowDialog();
            }

            customComponentSetWindow.Focus();
            ToggleComponentSetButtons();
        }

        private void OpenModelSourcesWindow()
        {
            if (modelSourcesWindow == null || !modelSourcesWindow.IsLoaded)
            {
                modelSourcesWindow = new ModelSourcesWindow(Calculator);
                modelSourcesWindow.ShowDialog();
            }

            modelSourcesWindow.Focus();
        }

        /// <summary>
        /// The window opens only when the calculator judges its inputs valid. Otherwise the
        /// calculator's queued messages explain why.
        /// </summary>
        private void OpenHydrateEquilibriumCurveWindow()
        {
            if (Calculator.HydrateEquilibriumCurveCalculator.IsValid)
            {
                if (hydrateEquilibriumCurveWindow == null || !hydrateEquilibriumCurveWindow.IsLoaded)
                {
                    hydrateEquilibriumCurveWindow = new HydrateEquilibriumCurveWindow(Calculator);
                    hydrateEquilibriumCurveWindow.ShowDialog();
                    hydrateEquilibriumCurveWindow.Focus();
                }
                else
                {
                    hydrateEquilibriumCurveWindow.Focus();
                }
            }
            else
            {
                Misc.ProcessMessages(Calculator.Messages);
            }
        }

        private void OpenPhaseEnvelopeWindow()
        {
            if (phaseEnvelopeWindow == null || !phaseEnvelopeWindow.IsLoaded)
            {
                phaseEnvelopeWindow = new PhaseEnvelopeWindow(Calculator);
                phaseEnvelopeWindow.ShowDialog();
            }

            phaseEnvelopeWindow.Focus();
        }

        private void OpenInhibitorCalculatorWindow()
        {
            if (inhibitorCalculatorWindow == null || !inhibitorCalculatorWindow.IsLoaded)
            {
                inhibitorCalculatorWindow = new InhibitorCalculatorWindow(Calculator);
                inhibitorCalculatorWindow.ShowDialog();
            }

            inhibitorCalculatorWindow.Focus();
        }

        /// <summary>
        /// Pending selection changes are pushed first, so the editor sees the current mixture.
        /// </summary>
        private void OpenPseudocomponentViewWindow()
        {
            UpdateFluidComponents();
            if (pseudocomponentViewWindow == null || !pseudocomponentViewWindow.IsLoaded)
            {
                pseudocomponentViewWindow = new PseudocomponentViewWindow(Calculator);
                pseudocomponentViewWindow.ShowDialog();
            }

            pseudocomponentViewWindow.Focus();
        }

        private void OpenPrecipitationCurveWindow()
        {
            if (precipitationCurveWindow == null || !precipitationCurveWindow.IsLoaded)
            {
                precipitationCurveWindow = new PrecipitationCurveWindow(Calculator);
                precipitationCurveWindow.ShowDialog();
            }

            precipitationCurveWindow.Focus();
        }

        /// <summary>
        /// Pending selection changes are pushed first, so the curve window works from the current
        /// mixture.
        /// </summary>
        private void OpenSolubilityCurveWindow()
        {
            UpdateFluidComponents();

            if (solubilityCurveWindow == null || !solubilityCurveWindow.IsLoaded)
            {
                solubilityCurveWindow = new SolubilityCurveWindow(Calculator);
                solubilityCurveWindow.ShowDialog();
            }

            solubilityCurveWindow.Focus();
        }

        /// <summary>
        /// Owned by this window, so it stays in front of it. A still-loaded instance is focused
        /// instead of being opened a second time.
        /// </summary>
        private void MenuPhaseProperties_Click(object sender, RoutedEventArgs e)
        {
            if (phasePropertiesWindow == null || !phasePropertiesWindow.IsLoaded)
            {
                phasePropertiesWindow = new PhasePropertiesWindow(Calculator) { Owner = this };
                phasePropertiesWindow.ShowDialog();
            }
            else
            {
                phasePropertiesWindow.Focus();
            }
        }

        // ReSharper disable once InconsistentNaming
        private void OpenFreezingPropensityWindow()
        {
            // Same reuse rule as the other tool windows: a new window is made only when none
            // exists or the old one has unloaded.
            if (freezingPropensityWindow == null || !freezingPropensityWindow.IsLoaded)
            {
                freezingPropensityWindow = new FreezingPropensityWindow(Calculator);
                freezingPropensityWindow.ShowDialog();
            }

            freezingPropensityWindow.Focus();
        }

        /// <summary>
        /// Sets the diffusion calculator's pressure and temperature before the window opens. The
        /// menu passes NaN for both, while the Flash tab button passes the current flash inputs.
        /// </summary>
        private void OpenThermodynamicFactorWindow(double pressure = double.NaN, double temperature = double.NaN)
        {
            Calculator.DiffusionCalculator.Pressure = pressure;
            Calculator.DiffusionCalculator.Temperature = temperature;

            // A single-component mixture opens the self-diffusion window; any other count opens
            // the mixture diffusion window. Each keeps its own reuse field.
            if (Calculator.UserMixture.Count == 1)
            {
                if (selfDiffusionWindow == null || !selfDiffusionWindow.IsLoaded)
                {
                    selfDiffusionWindow = new SelfDiffusionWindow(Calculator);
                    selfDiffusionWindow.ShowDialog();
                }

                selfDiffusionWindow.Focus();
            }
            else
            {
                if (thermodynamicFactorWindow == null || !thermodynamicFactorWindow.IsLoaded)
                {
                    thermodynamicFactorWindow = new DiffusionWindow(Calculator);
                    thermodynamicFactorWindow.ShowDialog();
                }

                thermodynamicFactorWindow.Focus();
            }
        }

        /// <summary>
        /// Always builds a fresh ion trio window owned by this one, passing the main window itself
        /// instead of the calculator.
        /// </summary>
        public void OpenIonTrioWindow()
        {
            ionTrioWindow = new IonTrioWindow(this)
            {
                Owner = this,
                WindowStartupLocation = WindowStartupLocation.CenterOwner,
                ShowInTaskbar = false
            };
            ionTrioWindow.ShowDialog();
        }

        /// <summary>
        /// Also built fresh each time, without an owner set here.
        /// </summary>
        public void OpenIonTrioCurvesWindow()
        {
            ionTrioCurvesWindow = new IonTrioCurvesWindow(this);
            ionTrioCurvesWindow.ShowDialog();
        }

        /// <summary>
        /// Builds the phase-composition grid's columns from the output's column names. Name 0 is
        /// the component, name 1 the total, and names 2 and up are the phases.
        /// </summary>
        private void PopulateFlashPhaseCompositionTable()
        {
            // Columns from the previous run are dropped, because the number of phases can change
            // between runs.
            dataGridFlashComponentResults.Columns.Clear();

            var outputColumns = Calculator.FlashCalculator.PhaseCompositionOutput.ColumnNames;
            var componentColumn = new DataGridTextColumn()
            {
                Header = outputColumns[0],
                Binding = new Binding("ComponentName"),
                IsReadOnly = true,
            };
            dataGridFlashComponentResults.Columns.Add(componentColumn);

            // The total binds to Fractions[0], so the phase columns start at Fractions[1].
            var totalColumn = new DataGridTextColumn()
            {
                Header = outputColumns[1],
                Binding = new Binding("Fractions[0]") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") },
                IsReadOnly = true,
            };
            dataGridFlashComponentResults.Columns.Add(totalColumn);

            // Column name k (k ≥ 2) binds to Fractions[k-1]. With ColumnCount 4, names 2 and 3
            // bind to Fractions[1] and Fractions[2].
            for (var i = 0; i < Calculator.FlashCalculator.PhaseCompositionOutput.ColumnCount - 2; i++)
            {
                DataGridTextColumn c = new DataGridTextColumn()
                {
                    Header = outputColumns[i + 2],
                    Binding = new Binding($"Fractions[{i + 1}]") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") },
                    IsReadOnly = true,
                };
                dataGridFlashComponentResults.Columns.Add(c);
            }
        }

        /// <summary>
        /// Builds the fugacity grid's columns. Its numbering differs from the composition grid: the
        /// total has its own Fugacity property, so the per-phase coefficients start at index 0.
        /// </summary>
        private void PopulateFlashFugacityTable()
        {
            dataGridFlashFugacityCoefficients.Columns.Clear();

            var outputColumns = Calculator.FlashCalculator.FugacityOutput.ColumnNames;
            var componentColumn = new DataGridTextColumn()
            {
                Header = outputColumns[0],
                Binding = new Binding("ComponentName"),
                IsReadOnly = true,
            };
            dataGridFlashFugacityCoefficients.Columns.Add(componentColumn);

            // This is the column whose header RefreshDataGridHeaders later replaces with the
            // unit-aware fugacity header.
            var totalColumn = new DataGridTextColumn()
            {
                Header = outputColumns[1],
                Binding = new Binding("Fugacity") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") },
                IsReadOnly = true,
            };
            dataGridFlashFugacityCoefficients.Columns.Add(totalColumn);

            // Column name k (k ≥ 2) binds to FugacityCoefficients[k-2]. With ColumnCount 4, names
            // 2 and 3 bind to indices 0 and 1.
            for (var i = 0; i < Calculator.FlashCalculator.FugacityOutput.ColumnCount - 2; i++)
            {
                DataGridTextColumn c = new DataGridTextColumn()
                {
                    Header = outputColumns[i + 2],
                    Binding = new Binding($"FugacityCoefficients[{i}]") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") },
                    IsReadOnly = true,
                };
                dataGridFlashFugacityCoefficients.Columns.Add(c);
            }
        }

        /// <summary>
        /// Builds the flash phase-properties grid: a wide name-with-unit column, then one value
        /// column per phase.
        /// </summary>
        private void PopulateFlashPropertiesTable()
        {
            dataGridFlashPhaseProperties.Columns.Clear();

            var outputColumns = Calculator.FlashCalculator.PhasePropertiesOutput.ColumnNames;
            var nameColumn = new DataGridTextColumn()
            {
                Header = outputColumns[0],
                Binding = new Binding("NameWithUnit"),
                MinWidth = 240,
                IsReadOnly = true,
            };
            dataGridFlashPhaseProperties.Columns.Add(nameColumn);

            // Column name k (k ≥ 1) binds to Values[k-1]. With ColumnCount 3, names 1 and 2 bind
            // to Values[0] and Values[1].
            for (var i = 0; i < Calculator.FlashCalculator.PhasePropertiesOutput.ColumnCount - 1; i++)
            {
                DataGridTextColumn c = new DataGridTextColumn()
                {
                    Header = outputColumns[i + 1],
                    Binding = new Binding($"Values[{i}]") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") },
                    IsReadOnly = true,
                };
                dataGridFlashPhaseProperties.Columns.Add(c);
            }
        }

        /// <summary>
        /// Same column scheme as the flash composition table, but reading the hydrate calculator's
        /// output.
        /// </summary>
        private void PopulateHydratePhaseCompositionTable()
        {
            dataGridHydratePhaseComposition.Columns.Clear();

            var outputColumns = Calculator.HydrateCalculator.PhaseCompositionOutput.ColumnNames;
            var componentColumn = new DataGridTextColumn()
            {
                Header = outputColumns[0],
                Binding = new Binding("ComponentName"),
                IsReadOnly = true,
            };
            dataGridHydratePhaseComposition.Columns.Add(componentColumn);

            var totalColumn = new DataGridTextColumn()
            {
                Header = outputColumns[1],
                Binding = new Binding("Fractions[0]") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") },
                IsReadOnly = true,
            };
            dataGridHydratePhaseComposition.Columns.Add(totalColumn);

            for (var i = 0; i < Calculator.HydrateCalculator.PhaseCompositionOutput.ColumnCount - 2; i++)
            {
                DataGridTextColumn c = new DataGridTextColumn()
                {
                    Header = outputColumns[i + 2],
                    Binding = new Binding($"Fractions[{i + 1}]") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") },
                    IsReadOnly = true,
                };
                dataGridHydratePhaseComposition.Columns.Add(c);
            }
        }

        /// <summary>
        /// Builds the hydrate phase-properties grid with the name column plus only the
        /// hydrate-and-ice phase values. Every shown value column is headed "Value", whatever its
        /// column name.
        /// </summary>
        private void PopulateHydratePhasePropertiesTable()
        {
            dataGridHydratePhaseProperties.Columns.Clear();

            var nameColumn = new DataGridTextColumn()
            {
                Header = Calculator.HydrateCalculator.PhasePropertiesOutput.ColumnNames[0],
                Binding = new Binding("NameWithUnit"),
                MinWidth = 240,
                IsReadOnly = true,
            };
            dataGridHydratePhaseProperties.Columns.Add(nameColumn);

            for (var i = 0; i < Calculator.HydrateCalculator.PhasePropertiesOutput.ColumnCount - 1; i++)
            {
                // ColumnPhaseTypeIds is indexed like ColumnNames, hence i + 1, while Values is
                // offset by one, hence i. If the ids are [name, vapour, hydrate-and-ice], only
                // Values[1] is shown.
                if (Calculator.HydrateCalculator.PhasePropertiesOutput.ColumnPhaseTypeIds[i + 1] == (int)PhaseType.HydrateAndIce)
                {
                    var c = new DataGridTextColumn()
                    {
                        Header = "Value",
                        Binding = new Binding($"Values[{i}]") { Converter = (IValueConverter)FindResource("DoubleDisplayConverter") },
                        IsReadOnly = true,
                    };
                    dataGridHydratePhaseProperties.Columns.Add(c);
                }
            }
        }

        /// <summary>
        /// Moves the highlighted selected component one place up (-1) or down (+1). With no
        /// highlight, or at either end, nothing changes.
        /// </summary>
        private void MoveSelectedComponent(int direction)
        {
            var component = listViewSelectedComponents.SelectedItem as Component;
            if (component == null)
            {
                return;
            }

            // Works on a copy of the displayed order, so the bound collection is rewritten only
            // once the new order is known.
            var items = listViewSelectedComponents.Items.Cast<Component>().ToList();
            var currentIndex = items.IndexOf(component);
            var newIndex = currentIndex + direction;
            // For example, with three items, moving the last one down gives index 3, which is out
            // of range, so nothing changes.
            if (newIndex < 0 || newIndex >= items.Count)
            {
                return;
            }

            items.RemoveAt(currentIndex);
            items.Insert(newIndex, component);

            // The shared collection is cleared and refilled instead of reordered in place, and the
            // bound list view shows the new order.
            Calculator.SelectedComponents.Items.Clear();
            foreach (var item in items)
            {
                Calculator.SelectedComponents.Items.Add(item);
            }

            // Re-highlights the moved component, since refilling the collection drops the list
            // view's selection. The order change marks the mixture dirty.
            listViewSelectedComponents.SelectedItem = component;
            ToggleEnabledButtons();
            mixtureChanged = true;
        }

        /// <summary>
        /// Attempt to transfer the component from the "available" list to the "selected" list.
        /// Performs validation in case adding this would exceed the maxinum DLL limit or if the user tries to add a second type of hydrogen molecule.
        /// </summary>
        public bool TryAddComponentFromLookup(Component component)
        {
            // Null input and components already selected are refused, so the method is safe to
            // call from the lookup window for any match.
            if (component == null || Calculator.SelectedComponents.Items.Contains(component))
            {
                return false;
            }

            // The DLL takes at most 50 components, and one component can count as several. With 48
            // already used, a component counting 3 gives 51 and is refused with a message.
            if ((Calculator.SelectedComponents.DllComponentCount + component.DllComponentCount) > 50)
            {
                Misc.ProcessMessage(new TooManyComponents());
                return false;
            }

            // Two hydrogen components may be selected together only when neither is mixed-spin. A
            // mixed-spin hydrogen excludes every other hydrogen, and any hydrogen is refused when
            // a mixed-spin one is already selected.
            if (component.IsHydrogen)
            {
                bool added = component.IsMixedSpinHydrogen;

                foreach (var item in Calculator.SelectedComponents.Items)
                {
                    if (item.IsHydrogen && (added || item.IsMixedSpinHydrogen))
                    {
                        Misc.ProcessMessage(new HydrogenAlreadyPresent());
                        return false;
                    }
                }
            }

            // Moving between lists is done by hand here: the component is added to the selected
            // list and removed from the available list, then the button state is refreshed and the
            // mixture marked dirty.
            Calculator.SelectedComponents.Items.Add(component);
            Calculator.AvailableComponents.Items.Remove(component);
            ToggleEnabledButtons();
            mixtureChanged = true;
            return true;
        }

        /// <summary>
        /// Attempt to transfer the component from the "selected" list to the "available" list.
        /// Refreshes the available component list so the component reappears.
        /// </summary>
        public bool TryRemoveComponentFromSelection(Component component)
        {
            // Returns false when the component is null or not selected, so callers can tell
            // whether anything changed.
            if (component == null || !Calculator.SelectedComponents.Items.Contains(component))
            {
                return false;
            }

            Calculator.SelectedComponents.Items.Remove(component);
            // The available list is rebuilt by the calculator instead of re-inserting the
            // component, so it reappears only where the current component set allows.
            Calculator.RefreshAvailableComponents();
            ToggleEnabledButtons();
            mixtureChanged = true;
            return true;
        }

        /// <summary>
        /// Move the currently selected component(s) between the "available" and "selected" lists.
        /// Performs validation in case adding would exceed the maxinum DLL limit or if the user tries to add a second type of hydrogen molecule.
        /// </summary>
        private void AddOrRemoveHighlightedComponents()
        {
            // Builds the new selection in toLeft: first every currently selected component except
            // the highlighted ones, which are being removed.
            var toLeft = new List<Component>();
            foreach (Component item in listViewSelectedComponents.Items)
            {
                toLeft.Add(item);
            }

            // Removing a highlighted selected item drops it from the new list; it returns to the
            // available list when that list is rebuilt at the end.
            foreach (Component item in listViewSelectedComponents.SelectedItems)
            {
                toLeft.Remove(item);
            }

            // Tracks hydrogen among the components staying selected and the highlighted available
            // items. addedHydrogen records that one is kept or was accepted, hydrogenMixedSpin
            // whether any of those is mixed-spin, and showWarning keeps the message to a single
            // showing.
            bool addedHydrogen = toLeft.Any(c => c.IsHydrogen), hydrogenMixedSpin = toLeft.Any(c => c.IsMixedSpinHydrogen), showWarning = false;
            foreach (Component item in listViewAvailableComponents.Items)
            {
                if (listViewAvailableComponents.SelectedItems.Contains(item))
                {
                    if (item.IsHydrogen)
                    {
                        bool isMixedSpinHydrogen = item.IsMixedSpinHydrogen;

                        // A later hydrogen is skipped when either it or an earlier kept or accepted
                        // hydrogen is mixed-spin. For example, highlighting a mixed-spin hydrogen
                        // and then another hydrogen keeps only the first.
                        if (addedHydrogen && (isMixedSpinHydrogen || hydrogenMixedSpin))
                        {
                            if (!showWarning)
                            {
                                Misc.ProcessMessage(new HydrogenAlreadyPresent());
                                showWarning = true;
                            }

                            continue;
                        }

                        addedHydrogen = true;
                        // Accepted items keep the available list's order and go after the
                        // components that stayed selected.
                        hydrogenMixedSpin |= isMixedSpinHydrogen;
                    }

                    toLeft.Add(item);
                }
            }

            // The selection is rebuilt from scratch so the DLL component count starts from zero
            // for the limit check below.
            Calculator.SelectedComponents.Items.Clear();
            foreach (var item in toLeft)
            {
                // Filling stops at the first item that would push the DLL count over 50; that item
                // and every later one are left out. With 49 used, an item counting 2 and
                // everything after it are dropped.
                if ((Calculator.SelectedComponents.DllComponentCount + item.DllComponentCount) > 50)
                {
                    Misc.ProcessMessage(new TooManyComponents());
                    break;
                }

                Calculator.SelectedComponents.Items.Add(item);
            }

            // Rebuilding the available list shows removed items again and drops newly selected
            // ones.
            Calculator.RefreshAvailableComponents();
            ToggleEnabledButtons();
            mixtureChanged = true;
        }

        // ReSharper disable InconsistentNaming
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // These handlers are attached only after load, so selections made while the bindings
            // first fill the combo boxes do not switch automatic model selection off.
            comboBoxSolidTabModel.SelectionChanged += ComboBoxModel_SelectionChanged;
            comboBoxHydrateTabModel.SelectionChanged += ComboBoxModel_SelectionChanged;
            comboBoxHydrateTabFormation.SelectionChanged += ComboBoxModel_SelectionChanged;
            comboBoxComponentSet.SelectionChanged += ComboBoxComponentSet_SelectionChanged;
            Misc.ProcessMessages(Calculator.Messages);
        }

        /// <summary>
        /// Editing is allowed only for non-built-in sets, so the buttons follow the new selection.
        /// </summary>
        private void ComboBoxComponentSet_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ToggleComponentSetButtons();
        }

        /// <summary>
        /// Asks about keeping settings when the user data directory is new, saves general settings,
        /// optionally starts a replacement process, and then shuts the whole application down.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // If user data directory did not exist up front, ask for persise preference
            if (createdUserDirectory)
            {
                // Yes and No set whether user settings are kept. Cancel aborts the close without
                // saving anything.
                var result = MessageBox.Show("Do you want to save your user settings before exiting?", "ThermoFAST", MessageBoxButton.YesNoCancel, MessageBoxImage.Question);
                if (result == MessageBoxResult.Yes)
                {
                    Calculator.PersistUserSettings = true;
                    MessageBox.Show("Saving user settings to " + TFCalculator.UserSettingsFile, "ThermoFAST", MessageBoxButton.OK, MessageBoxImage.Information);
                }
                else if (result == MessageBoxResult.No)
                {
                    Calculator.PersistUserSettings = false;
                }
                else
                {
                    // Setting e.Cancel keeps the window open; the early return also skips the
                    // settings save and shutdown.
                    e.Cancel = true;
                    return;
                }

                // Cleared once answered, so a close that is later cancelled (for example by a
                // failed restart) does not ask the same question again.
                createdUserDirectory = false;
            }

            // General settings are saved on every close when a user data directory is available,
            // whatever the answer above.
            if (UserDataAvailable)
            {
                Calculator.SaveGeneralSettings();
            }

            // Set only while MenuPreferences_Click calls Close, so an ordinary close never starts
            // a new process.
            if (restartRequested)
            {
                try
                {
                    // Only Win32Exception and InvalidOperationException are caught. Any other
                    // failure is not handled here and is left to propagate.
                    App.StartReplacementProcess();
                }
                catch (Exception ex) when (ex is System.ComponentModel.Win32Exception || ex is InvalidOperationException)
                {
                    MessageBox.Show(this,
                        "ThermoFAST could not restart. The folder change will apply the next time you open it.\n\n" + ex.Message,
                        "ThermoFAST", MessageBoxButton.OK, MessageBoxImage.Error);
                    // A failed restart keeps the application open. The message says the change
                    // takes effect on the next start.
                    e.Cancel = true;
                    return;
                }
            }

            // Shutdown ends the application, including any modeless tool windows still open.
            Application.Current.Shutdown();
        }

        /// <summary>
        /// Double-clicking an available component adds it after the same hydrogen and 50-component
        /// checks as TryAddComponentFromLookup, applied in the opposite order.
        /// </summary>
        private void ListViewAvailableComponents_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            var l = sender as ListView;
            if (l == null) return;

            // A double-click with no highlighted item does nothing.
            var component = (Component)l.SelectedItem;
            if (component != null)
            {
                // Only allow one type of hydrogen
                if (component.IsHydrogen)
                {
                    var isMixedSpinHydrogen = component.IsMixedSpinHydrogen;
                    foreach (var item in Calculator.SelectedComponents.Items)
                    {
                        if (item.IsHydrogen && (isMixedSpinHydrogen || item.IsMixedSpinHydrogen))
                        {
                            Misc.ProcessMessage(new HydrogenAlreadyPresent());
                            return;
                        }
                    }
                }

                // Block the addition if the user has surpassed the DLL component limit
                if (Calculator.SelectedComponents.DllComponentCount + component.DllComponentCount > 50)
                {
                    Misc.ProcessMessage(new TooManyComponents());
                    return;
                }

                // Move the selected item between lists
                Calculator.SelectedComponents.Items.Add(component);
                Calculator.AvailableComponents.Items.Remove(component);
                ToggleEnabledButtons();
                mixtureChanged = true;
            }
        }

        /// <summary>
        /// Double-clicking a selected component removes it. As in TryRemoveComponentFromSelection,
        /// the available list is rebuilt rather than re-inserted into.
        /// </summary>
        private void ListViewSelectedComponents_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            var l = sender as ListView;
            if (l == null) return;

            var component = (Component)l.SelectedItem;
            if (component != null)
            {
                // Selected item will not be in available list, so use scraping algorithm
                Calculator.SelectedComponents.Items.Remove(component);
                Calculator.RefreshAvailableComponents();
                ToggleEnabledButtons();
                mixtureChanged = true;
            }
        }

        /// <summary>
        /// Clears the selection and resets hydrate water activity to 1, the value for pure water.
        /// It then marks the mixture dirty, so the emptied selection reaches the calculator on the
        /// next commit.
        /// </summary>
        private void ButtonFluidClearAll_Click(object sender, RoutedEventArgs e)
        {
            ClearFluidsTab();
            Calculator.HydrateCalculator.WaterActivity = 1;
            mixtureChanged = true;
        }

        // Don't allow selected user components to disappear from selection
        private void ListViewAvailableComponents_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // A mouse-down in either list clears the highlights in both lists, so a new selection
            // always starts clean.
            listViewSelectedComponents.SelectedItems.Clear();
            listViewAvailableComponents.SelectedItems.Clear();
        }

        // Don't allow selected user components to disappear from selection
        private void ListViewSelectedComponents_MouseDown(object sender, MouseButtonEventArgs e)
        {
            listViewSelectedComponents.SelectedItems.Clear();
            listViewAvailableComponents.SelectedItems.Clear();
        }

        // Don't allow selected user components to disappear from selection
        private void ListViewAvailableComponents_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            listViewSelectedComponents.SelectedItems.Clear();
        }

        // Don't allow selected user components to disappear from selection
        private void ListViewSelectedComponents_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            listViewAvailableComponents.SelectedItems.Clear();
        }

        /// <summary>
        /// Up and down arrows move the highlighted selected component one position.
        /// </summary>
        private void ButtonFluidMoveUp_Click(object sender, RoutedEventArgs e)
        {
            MoveSelectedComponent(-1);
        }

        private void ButtonFluidMoveDown_Click(object sender, RoutedEventArgs e)
        {
            MoveSelectedComponent(1);
        }

        /// <summary>
        /// The lookup window gets this window as well as the calculator, so it can call
        /// TryAddComponentFromLookup.
        /// </summary>
        private void ButtonComponentLookup_Click(object sender, RoutedEventArgs e)
        {
            var dialog = new ComponentLookupWindow(this, Calculator);
            dialog.ShowDialog();
        }

        /// <summary>
        /// The three move buttons call the same method, which handles both directions. They differ
        /// only in which list must have a highlight before anything happens.
        /// </summary>
        private void ButtonFluidMoveSelected_Click(object sender, RoutedEventArgs e)
        {
            // Move any highlighted components
            if (listViewSelectedComponents.SelectedItems.Count > 0 || listViewAvailableComponents.SelectedItems.Count > 0)
            {
                AddOrRemoveHighlightedComponents();
            }
        }

        private void ButtonFluidMoveLeft_Click(object sender, RoutedEventArgs e)
        {
            // Move selected component back to composent list
            if (listViewSelectedComponents.SelectedItems.Count > 0)
            {
                AddOrRemoveHighlightedComponents();
            }
        }

        private void ButtonFluidMoveRight_Click(object sender, RoutedEventArgs e)
        {
            // Move selected component to selected component list
            if (listViewAvailableComponents.SelectedItems.Count > 0)
            {
                AddOrRemoveHighlightedComponents();
            }
        }

        /// <summary>
        /// Each logo image opens an external web page through the shell's default handler.
        /// </summary>
        private void ImageSYTEFEN_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            System.Diagnostics.Process.Start("http://www.research-group.example");
        }

        private void ImageOBVOBEX_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            System.Diagnostics.Process.Start("https://www.industry-association.example");
        }

        private void ImageVELLATRA_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            System.Diagnostics.Process.Start("http://www.research-centre.example");
        }

        private void ImageTiebacks_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            System.Diagnostics.Process.Start("https://www.training-centre.example/");
        }

        private void ImageWELVANO_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            System.Diagnostics.Process.Start("http://www.university.example");
        }

        /// <summary>
        /// Close goes through Window_Closing, so the settings question and save still happen.
        /// </summary>
        private void MenuExit_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// The mixing-rule info text is the same whichever rule is selected.
        /// </summary>
        private void InfoButtonMixingRule_Click(object sender, RoutedEventArgs e)
        {
            var button = sender as WpfControls.InfoButton;
            var mixingRule = Calculator.UserModels.MixingRuleModel;

            button.MessageBody = "The mixing rule determines how pure component parameters are combined in a fluid mixture model. Click the button to view the mixing rule used by the current fluid model and edit associated parameters.";
            button.MessageTitle = "Mixing Rule";
        }

        private void InfoButtonEcsBips_Click(object sender, RoutedEventArgs e)
        {
            var button = sender as WpfControls.InfoButton;

            button.MessageBody = "The Extended Corresponding States model allows for binary interaction parameters to improve accuracy for mixtures; these can be edited.";
            button.MessageTitle = "ECS BIPs";
        }

        /// <summary>
        /// The normalisation controls are set once the grid loads, when the mixture and its total
        /// are available.
        /// </summary>
        private void DataGridComposition_Loaded(object sender, RoutedEventArgs e)
        {
            ToggleNormalisationVisible();
        }

        /// <summary>
        /// Zeroes every weight but keeps the components. An all-zero total shows NOT NORMALISED and
        /// disables the tools that need a positive total.
        /// </summary>
        private void ButtonCompositionClearAll_Click(object sender, RoutedEventArgs e)
        {
            Calculator.UserMixture.ClearWeights();
            SetNormalisedStatus(0);
            // Water activity goes back to 1, as in the Fluid tab's Clear All.
            Calculator.HydrateCalculator.WaterActivity = 1;
            ToggleEnabledButtons();
            mixtureChanged = true;
        }

        /// <summary>
        /// After Normalise, the status is forced to "normalised" by passing 1, without reading the
        /// total again.
        /// </summary>
        private void ButtonCompositionNormalise_Click(object sender, RoutedEventArgs e)
        {
            Calculator.UserMixture.Normalise();
            SetNormalisedStatus(1);
            ToggleEnabledButtons();
            mixtureChanged = true;
        }

        /// <summary>
        /// Fill Balance changes the total in a way this window cannot predict, so the status is
        /// recomputed from the mixture.
        /// </summary>
        private void ButtonCompositionFillBalance_Click(object sender, RoutedEventArgs e)
        {
            Calculator.UserMixture.FillBalance();
            SetNormalisedStatus(Calculator.UserMixture.TotalWeight);
            ToggleEnabledButtons();
            mixtureChanged = true;
        }

        /// <summary>
        /// Checks a composition edit before the binding commits it. CellEditEnding runs while the
        /// bound property still holds the old value, so anything derived from the new value has to
        /// be worked out here.
        /// </summary>
        private void DataGridComposition_CellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            // The column is identified by its binding path ("Alias", "Weight" or "CanFormSolid").
            // Changing a binding path in the XAML drops that column's checks.
            var columnAttributeName = ((e.Column as DataGridBoundColumn)?.Binding as Binding)?.Path.Path;
            var comp = e.Row.Item as MixtureComponent;
            if (comp != null)
            {
                switch (columnAttributeName)
                {
                    // Setting the editor text back to the old alias before returning makes the
                    // commit that follows write the old value back.
                    case "Alias":
                        var textBoxAlias = e.EditingElement as TextBox;
                        if (textBoxAlias != null)
                        {
                            var newName = textBoxAlias.Text.Trim();
                            // Blank names and names already used by another component are refused.
                            // Keeping the same name is allowed, since the duplicate check runs
                            // only when the name changed.
                            if (newName == "")
                            {
                                Misc.ProcessMessage(new EmptyMixtureComponentName());
                                textBoxAlias.Text = comp.Alias;
                                return;
                            }

                            if (newName != comp.Alias && Calculator.UserMixture.ContainsComponent(newName))
                            {
                                Misc.ProcessMessage(new DuplicateMixtureComponentName(newName));
                                textBoxAlias.Text = comp.Alias;
                                return;
                            }
                        }

                        break;

                    // The weight text is parsed with double.TryParse. Unparsable or negative
                    // values show a message, and the editor is set to "0" so the commit stores
                    // zero.
                    case "Weight":
                        // Update normalisation status
                        var textBoxWeight = e.EditingElement as TextBox;
                        // double.TryParse without culture arguments uses the current culture's
                        // number format.
                        if (!double.TryParse(textBoxWeight.Text, out double editedWeight) || editedWeight < 0)
                        {
                            Misc.ProcessMessage(new InvalidNonNegativeParameter("Weighting"));
                            textBoxWeight.Text = "0";
                            editedWeight = 0;
                        }

                        // Don't trust the adjusted component (bug), so back-calculate the new total
                        var oldComponentFraction = comp.Weight;
                        // The new total is old total plus the change in this weight. With total
                        // 100, old weight 20 and new weight 30, newTotal is 110, shown as NOT
                        // NORMALISED.
                        var delta = editedWeight - oldComponentFraction;
                        var newTotal = delta + Calculator.UserMixture.TotalWeight;

                        SetNormalisedStatus(newTotal);
                        // The back-calculated total is passed on, so the tool buttons follow the
                        // edit before the mixture itself is updated.
                        ToggleEnabledButtons(newTotal);
                        mixtureChanged = true;
                        break;

                    // The solid-forming checkbox changes nothing in this window; the mixture only
                    // has to be marked dirty.
                    case "CanFormSolid":
                        // Algorithms won't take ice into account unless the Can Freeze checkbox is enabled when results are updated
                        mixtureChanged = true;
                        break;
                }
            }
        }

        /// <summary>
        /// Changing the flash type hides old results and resets the input boxes to the new type's
        /// no-result layout.
        /// </summary>
        private void ComboBoxFlashType_DropDownClosed(object sender, EventArgs e)
        {
            // Hide stale results
            gridFlashOutput.Visibility = System.Windows.Visibility.Hidden;
            ToggleFlashTextBoxesEnabled(false);
        }

        /// <summary>
        /// Runs the flash when its inputs are valid, rebuilds the dynamic result grids after a good
        /// run, and shows the output only when it can be displayed.
        /// </summary>
        private void ButtonFlashCalculate_Click(object sender, RoutedEventArgs e)
        {
            var haveResult = false;
            var calculator = Calculator.FlashCalculator;

            // Invalid inputs skip the run. The calculator's messages, which say what is wrong, are
            // still shown.
            if (calculator.IsValid)
            {
                calculator.Run();
                haveResult = calculator.OutputValid;
            }

            Misc.ProcessMessages(Calculator.Messages);
            // The output is hidden while the grids are rebuilt, and shown again only at the end if
            // the run is usable.
            gridFlashOutput.Visibility = Visibility.Hidden;
            if (haveResult)
            {
                // The three dynamic grids are rebuilt only after a good run, since they depend on
                // the new column names.
                PopulateFlashPhaseCompositionTable();
                PopulateFlashFugacityTable();
                PopulateFlashPropertiesTable();
            }
            // Legacy mode hides the fugacity and phase-properties tabs entirely; otherwise both
            // are shown.
            if (Calculator.UserModels.UseLegacyVB)
            {
                tabItemFlashFugacityCoefficients.Visibility = Visibility.Hidden;
                tabItemFlashPhaseProperties.Visibility = Visibility.Hidden;
            }
            else
            {
                tabItemFlashFugacityCoefficients.Visibility = Visibility.Visible;
                tabItemFlashPhaseProperties.Visibility = Visibility.Visible;
            }
            // Each run opens on the phase amounts tab, which always exists.
            tabItemFlashMixtureResults.IsSelected = true;
            // Must follow PopulateFlashFugacityTable, which resets the fugacity header this call
            // replaces.
            RefreshDataGridHeaders();

            // The hydrate properties tab appears only when the flash found a hydrate phase.
            tabItemFlashHydrateProperties.Visibility = calculator.HaveHydratePhase ? Visibility.Visible : Visibility.Hidden;
            // In legacy mode only FlashPT output is shown. For example, a legacy BubbleP run with
            // a result still leaves the grid hidden.
            gridFlashOutput.Visibility = haveResult && (!Calculator.UserModels.UseLegacyVB || calculator.CalculationType == CalculationType.FlashPT) ? Visibility.Visible : Visibility.Hidden;
            // With a result, the computed pressure or temperature boxes are enabled so their
            // values can be read.
            ToggleFlashTextBoxesEnabled(haveResult);
        }

        private void ButtonFlashClearAll_Click(object sender, RoutedEventArgs e)
        {
            ClearFlashTab();
        }

        /// <summary>
        /// Hides output and restores the no-result input layout before the calculator's own Clear
        /// resets its values.
        /// </summary>
        private void ClearFlashTab()
        {
            gridFlashOutput.Visibility = Visibility.Hidden;
            ToggleFlashTextBoxesEnabled(false);
            Calculator.FlashCalculator.Clear();
        }

        /// <summary>
        /// Enter moves to the next input for the flash type: temperature for PT, quality for PQ,
        /// enthalpy for PH and entropy for PS. Any other type goes straight to Calculate.
        /// </summary>
        private void TextBoxFlashPressure_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // For PT the sequence is pressure, temperature, then Calculate.
                if (Calculator.FlashCalculator.CalculationType == CalculationType.FlashPT)
                {
                    textBoxFlashTemperature.Focus();
                    textBoxFlashTemperature.SelectAll();
                }
                else if (Calculator.FlashCalculator.CalculationType == CalculationType.FlashPQ)
                {
                    textBoxFlashQuality.Focus();
                    textBoxFlashQuality.SelectAll();
                }
                else if (Calculator.FlashCalculator.CalculationType == CalculationType.FlashPH)
                {
                    textBoxFlashEnthalpy.Focus();
                    textBoxFlashEnthalpy.SelectAll();
                }
                else if (Calculator.FlashCalculator.CalculationType == CalculationType.FlashPS)
                {
                    textBoxFlashEntropy.Focus();
                    textBoxFlashEntropy.SelectAll();
                }
                else
                {
                    buttonFlashCalculate.Focus();
                }
            }
        }

        /// <summary>
        /// Enter moves from temperature to quality for TQ or density for TD; any other type goes to
        /// Calculate.
        /// </summary>
        private void TextBoxFlashTemperature_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                if (Calculator.FlashCalculator.CalculationType == CalculationType.FlashTQ)
                {
                    textBoxFlashQuality.Focus();
                    textBoxFlashQuality.SelectAll();
                }
                else if (Calculator.FlashCalculator.CalculationType == CalculationType.FlashTD)
                {
                    textBoxFlashDensity.Focus();
                    textBoxFlashDensity.SelectAll();
                }
                else
                {
                    buttonFlashCalculate.Focus();
                }
            }
        }

        private void TextBoxFlashEnthalpy_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                buttonFlashCalculate.Focus();
            }
        }

        /// <summary>
        /// In a UD flash, the internal energy box is followed by density, the other input of that
        /// type.
        /// </summary>
        private void TextBoxFlashInternalEnergy_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                textBoxFlashDensity.Focus();
                textBoxFlashDensity.SelectAll();
            }
        }

        private void TextBoxFlashEntropy_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                buttonFlashCalculate.Focus();
            }
        }

        private void TextBoxFlashQuality_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                buttonFlashCalculate.Focus();
            }
        }

        private void TextBoxFlashQuality_TextChanged(object sender, TextChangedEventArgs e)
        {
            //Must ensure that any subsequent calculation is redone
            gridFlashOutput.Visibility = Visibility.Hidden;
        }

        private void TextBoxFlashDensity_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                buttonFlashCalculate.Focus();
            }
        }

        /// <summary>
        /// Runs the solids calculation when its inputs are valid and always shows the calculator's
        /// messages.
        /// </summary>
        private void ButtonSolidsCalculate_Click(object sender, RoutedEventArgs e)
        {
            var calculator = Calculator.SolidCalculator;
            var isValid = false;

            if (calculator.IsValid)
            {
                calculator.Run();
                isValid = calculator.OutputValid;
            }

            Misc.ProcessMessages(Calculator.Messages);

            // Only TGivenP shows the transitions grid and only SolubilityGivenPT shows the
            // solubility row. Other types change no visibility here.
            if (calculator.CalculationType == SolidCalculationType.TGivenP)
            {
                gridSolidsOutput.Visibility = isValid ? Visibility.Visible : Visibility.Hidden;
            }
            else if (calculator.CalculationType == SolidCalculationType.SolubilityGivenPT)
            {
                rowSolidSolubility.Visibility = isValid ? Visibility.Visible : Visibility.Hidden;
            }
        }

        private void ButtonSolidsClearAll_Click(object sender, RoutedEventArgs e)
        {
            ClearSolidsTab();
        }

        /// <summary>
        /// Enter goes from pressure to temperature only in a solubility calculation, the only
        /// solids type with a temperature row.
        /// </summary>
        private void TextBoxSolidsPressure_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                if (Calculator.SolidCalculator.CalculationType == SolidCalculationType.SolubilityGivenPT)
                {
                    textBoxSolidsTemperature.Focus();
                    textBoxSolidsTemperature.SelectAll();
                }
                else
                {
                    buttonSolidsCalculate.Focus();
                }
            }
        }

        /// <summary>
        /// Runs the hydrate calculation when its inputs are valid and always shows the calculator's
        /// messages.
        /// </summary>
        private void ButtonHydratesCalculate_Click(object sender, RoutedEventArgs e)
        {
            var haveResult = false;

            if (Calculator.HydrateCalculator.IsValid)
            {
                Calculator.HydrateCalculator.Run();
                haveResult = Calculator.HydrateCalculator.OutputValid;
            }

            Misc.ProcessMessages(Calculator.Messages);
            // A valid result shows the output area. The result tabs are shown and their grids
            // rebuilt only when hydrates were actually found.
            if (haveResult)
            {
                gridHydratesOutput.Visibility = Visibility.Visible;
                // When no hydrates form, the output area shows with its tabs hidden.
                tabControlHydratesOutput.Visibility = Calculator.HydrateCalculator.HaveHydrates ? Visibility.Visible : Visibility.Hidden;
                if (Calculator.HydrateCalculator.HaveHydrates)
                {
                    PopulateHydratePhaseCompositionTable();
                    PopulateHydratePhasePropertiesTable();
                }
            }
            else
            {
                // The chained assignment hides both the output area and its tab control.
                gridHydratesOutput.Visibility = tabControlHydratesOutput.Visibility = Visibility.Hidden;
            }

            // Enables the computed pressure or temperature box when a result exists.
            ToggleHydratesTextBoxesEnabled(haveResult);
        }

        private void ButtonHydratesClearAll_Click(object sender, RoutedEventArgs e)
        {
            ClearHydratesTab();
        }

        private void TextBoxHydratesPressure_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                buttonHydratesCalculate.Focus();
            }
        }

        private void TextBoxHydratesTemperature_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                buttonHydratesCalculate.Focus();
            }
        }

        /// <summary>
        /// Switching the hydrate type hides old output and swaps which of pressure or temperature
        /// is an input.
        /// </summary>
        private void ComboBoxHydrateCalculationType_DropDownClosed(object sender, EventArgs e)
        {
            // Hide stale results
            gridHydratesOutput.Visibility = Visibility.Hidden;
            ToggleHydratesTextBoxesEnabled(false);
        }

        /// <summary>
        /// Opens an information window for the clicked transition type; the hyperlink's NavigateUri
        /// text is passed as the key.
        /// </summary>
        private void HyperlinkSolidsTransitionType_Click(object sender, RoutedEventArgs e)
        {
            // OriginalSource is cast straight to Hyperlink; the handler is attached only through
            // the Hyperlink style in the transitions grid.
            var href = ((System.Windows.Documents.Hyperlink)e.OriginalSource).NavigateUri.OriginalString;
            // The row selection is cleared when the link is clicked.
            dataGridSolidsTransitions.UnselectAll();
            var transitionsInfoWindow = new SolidTransitionsInfo(href);
            transitionsInfoWindow.Show();
        }

        /// <summary>
        /// Runs for both check and uncheck. It updates the manual model controls and marks the
        /// mixture dirty, since the models in use may have changed.
        /// </summary>
        private void CheckBoxAutomaticModelSelection_CheckedChanged(object sender, RoutedEventArgs e)
        {
            // Switching to manual selection shows a warning once. The flag is cleared first, so
            // later switches stay silent.
            if (Calculator.ShowAutomaticModelWarning && !Calculator.UserModels.AutomaticModelSelection)
            {
                Calculator.ShowAutomaticModelWarning = false;
                Misc.ProcessMessage(new ManualModelSelection());
            }

            ToggleModelsEnabled();
            ToggleEcsBipButtonVisibility();
            mixtureChanged = true;
        }

        private void ButtonInhibitorCalculator_Click(object sender, RoutedEventArgs e)
        {
            OpenInhibitorCalculatorWindow();
        }

        /// <summary>
        /// Attached in Window_Loaded to the solid and hydrate combo boxes on the calculation tabs.
        /// Choosing a model there switches automatic selection off.
        /// </summary>
        private void ComboBoxModel_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            Calculator.UserModels.AutomaticModelSelection = false;
        }

        private void ButtonViewPhaseEnvelope_Click(object sender, RoutedEventArgs e)
        {
            OpenPhaseEnvelopeWindow();
        }

        /// <summary>
        /// Fills the info button from the model currently selected in the combo box, so the text
        /// always describes the current choice.
        /// </summary>
        private void InfoButtonSolidModel_Click(object sender, RoutedEventArgs e)
        {
            var button = sender as WpfControls.InfoButton;
            var model = comboBoxSolidModel.SelectedItem as SolidModel;

            button.MessageBody = model.Description;
            button.MessageTitle = "Solid Model: " + model.Name;
        }

        private void InfoButtonEosModel_Click(object sender, RoutedEventArgs e)
        {
            var button = sender as WpfControls.InfoButton;
            var model = comboBoxEosModel.SelectedItem as FluidModel;

            button.MessageBody = model.Description;
            button.MessageTitle = "Equation of State: " + model.Name;
        }

        private void InfoButtonHydrateModel_Click(object sender, RoutedEventArgs e)
        {
            var button = sender as WpfControls.InfoButton;
            var model = comboBoxHydrateModel.SelectedItem as HydrateModel;

            button.MessageBody = model.Description;
            button.MessageTitle = "Hydrates Model: " + model.Name;
        }

        private void InfoButtonHydrateType_Click(object sender, RoutedEventArgs e)
        {
            var button = sender as WpfControls.InfoButton;
            var type = comboBoxHydrateType.SelectedItem as HydrateType;

            button.MessageBody = "Denotes the hydrate structure to be searched for.";
            button.MessageTitle = "Hydrate Formation: " + type.Name;
        }

        /// <summary>
        /// The About, Contact, Cite, Acknowledgements and Disclaimer items each open a new modal
        /// window every time.
        /// </summary>
        private void MenuAboutUs_Click(object sender, RoutedEventArgs e)
        {
            var aboutBox = new AboutUsWindow();
            aboutBox.ShowDialog();
        }

        private void MenuContactUs_Click(object sender, RoutedEventArgs e)
        {
            var contactBox = new ContactUsWindow();
            contactBox.ShowDialog();
        }

        private void MenuHowToCite_Click(object sender, RoutedEventArgs e)
        {
            var howToCiteBox = new HowToCiteWindow();
            howToCiteBox.ShowDialog();
        }

        private void MenuAcknowledgements_Click(object sender, RoutedEventArgs e)
        {
            var acknowledgementsBox = new AcknowledgementsWindow();
            acknowledgementsBox.ShowDialog();
        }

        /// <summary>
        /// The publication items open their DOI links through the shell's default handler.
        /// </summary>
        private void MenuCB2019_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start("https://doi.org/10.1016/j.jct.2019.05.006");
        }

        private void MenuXY2022_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start("https://doi.org/10.1016/j.fuel.2021.123033");
        }

        /// <summary>
        /// Extracts the embedded conference paper into the documents folder and opens it with the
        /// default application.
        /// </summary>
        private void MenuOBVOBEX2018_Click(object sender, RoutedEventArgs e)
        {
            if (!Directory.Exists(TFCalculator.DocumentsDirectory))
            {
                Directory.CreateDirectory(TFCalculator.DocumentsDirectory);
            }

            // The file is written only when missing, so an existing copy is opened as it is.
            string fileName = Path.Combine(TFCalculator.DocumentsDirectory, "ThermoFAST (2018-OBVOBEX).pdf");
            if (!File.Exists(fileName))
            {
                var stream = new MemoryStream(ThermoFAST.Properties.Resources.ThermoFAST__2018_GPA_);
                FileStream f = new FileStream(fileName, FileMode.OpenOrCreate);
                stream.WriteTo(f);
                f.Close();
                stream.Close();
            }

            System.Diagnostics.Process.Start(fileName);
        }

        private void MenuPhDThesis_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start("https://doi.org/10.26182/5bc411e7ccc0d");
        }

        private void MenuDisclaimer_Click(object sender, RoutedEventArgs e)
        {
            var disclaimerBox = new DisclaimerWindow();
            disclaimerBox.ShowDialog();
        }

        private void MenuEula_Click(object sender, RoutedEventArgs e)
        {
            Documentation.ShowEula();
        }

        /// <summary>
        /// Writes the embedded user manual to the documents folder and opens it.
        /// </summary>
        private void MenuUserManual_Click(object sender, RoutedEventArgs e)
        {
            // Ensure folder exists
            if (!Directory.Exists(TFCalculator.DocumentsDirectory))
            {
                Directory.CreateDirectory(TFCalculator.DocumentsDirectory);
            }

            string fileName = Path.Combine(TFCalculator.DocumentsDirectory, "ThermoFAST User Manual.pdf");
            var stream = new MemoryStream(ThermoFAST.Properties.Resources.ThermoFAST_User_Manual);
            // FileMode.Create overwrites any existing copy, so the opened file is always the
            // embedded one.
            FileStream f = new FileStream(fileName, FileMode.Create);
            stream.WriteTo(f);
            f.Close();
            stream.Close();

            System.Diagnostics.Process.Start(fileName);
        }

        /// <summary>
        /// Opens the quick-start video through the shell.
        /// </summary>
        private void MenuQuickStartVideo_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start("https://www.youtube.com/watch?v=DTz7VbJVHCw&t=31s");
        }

        /// <summary>
        /// Applies the unit set shown as the clicked item's header and checks only that item.
        /// </summary>
        private void MenuUnitsSet_Click(object sender, RoutedEventArgs e)
        {
            var item = (MenuItem)sender;
            Calculator.UserUnits.SetUnits((UnitSet)item.Header);
            foreach (var unitSetItem in new[] { menuUnitsSIField, menuUnitsSIAcademic, menuUnitsUSFieldMolar, menuUnitsUSFieldMass })
            {
                unitSetItem.IsChecked = unitSetItem == item;
            }
        }

        /// <summary>
        /// Opens the custom units editor as a modeless window, reusing it while it is still loaded.
        /// </summary>
        private void MenuUnitsCustom_Click(object sender, RoutedEventArgs e)
        {
            // Refresh binding
            (sender as MenuItem)?.GetBindingExpression(MenuItem.IsCheckedProperty)?.UpdateTarget();

            // The window is shown with Show, not ShowDialog, so a second click finds it loaded and
            // only focuses it.
            if (customUnitsWindow == null || !customUnitsWindow.IsLoaded)
            {
                customUnitsWindow = new CustomUnitsWindow(Calculator);
                customUnitsWindow.Show();
            }

            customUnitsWindow.Focus();
        }

        /// <summary>
        /// Saves the current units as the default units file. Without a user data directory it does
        /// nothing; CreateDirectory does nothing when the folder already exists.
        /// </summary>
        private void MenuUnitsSaveAsDefault_Click(object sender, RoutedEventArgs e)
        {
            if (!UserDataAvailable)
            {
                return;
            }

            // Ensure folder exists
            Directory.CreateDirectory(TFCalculator.UserDataDirectory);
            Calculator.UserUnits.Save(TFCalculator.UserUnitsFile);
        }

        private void ButtonViewHydrateEquilibriumCurve_Click(object sender, RoutedEventArgs e)
        {
            OpenHydrateEquilibriumCurveWindow();
        }

        /// <summary>
        /// Copies the composition as the text from UserMixture.ToString, then confirms the copy.
        /// </summary>
        private void ButtonCompositionCopyData_Click(object sender, RoutedEventArgs e)
        {
            Clipboard.SetText(Calculator.UserMixture.ToString());
            Misc.ProcessMessage(new CopiedToClipboard());
        }

        /// <summary>
        /// Pastes a composition from the clipboard and updates the selected-component list to match
        /// it. This runs in the opposite direction to UpdateFluidComponents.
        /// </summary>
        private void ButtonCompositionPasteData_Click(object sender, RoutedEventArgs e)
        {
            // An empty clipboard does nothing.
            var s = Clipboard.GetText();
            if (s != "")
            {
                // The mixture is filled first, then the selected components are made to match it,
                // so both lists describe the pasted fluid.
                Calculator.UserMixture.PopulateFromString(s);
                // The button state and normalisation status are then recomputed from the pasted
                // total.
                Calculator.UpdateSelectedComponentsFromUserMixture();

                Misc.ProcessMessages(Calculator.Messages);
                ToggleEnabledButtons(Calculator.UserMixture.TotalWeight);
                ToggleNormalisationVisible();
            }
        }

        /// <summary>
        /// Copies the table on whichever result tab is selected. Invalid output gives a "no data"
        /// message instead.
        /// </summary>
        private void ButtonFlashCopyData_Click(object sender, RoutedEventArgs e)
        {
            var calculator = Calculator.FlashCalculator;

            // OutputValid is checked, not grid visibility, so output hidden by an input edit can
            // still be copied.
            if (calculator.OutputValid)
            {
                if (tabItemFlashMixtureResults.IsSelected)
                {
                    Clipboard.SetText(calculator.PhaseAmountsOutput.ToString());
                }
                else if (tabItemFlashComponentResults.IsSelected)
                {
                    Clipboard.SetText(calculator.PhaseCompositionOutput.ToString());
                }
                else if (tabItemFlashFugacityCoefficients.IsSelected)
                {
                    Clipboard.SetText(calculator.FugacityOutput.ToString());
                }
                else if (tabItemFlashPhaseProperties.IsSelected)
                {
                    Clipboard.SetText(calculator.PhasePropertiesOutput.ToString());
                }
                else if (tabItemFlashHydrateProperties.IsSelected)
                {
                    Clipboard.SetText(calculator.HydratePropertiesOutput.ToString());
                }

                Misc.ProcessMessage(new CopiedToClipboard());
            }
            else
            {
                Misc.ProcessMessage(new NoDataToCopy());
            }
        }

        /// <summary>
        /// Solids output is copied as the calculator's ResultString, whichever solids type was run.
        /// </summary>
        private void ButtonSolidsCopyData_Click(object sender, RoutedEventArgs e)
        {
            var calculator = Calculator.SolidCalculator;

            if (calculator.OutputValid)
            {
                Clipboard.SetText(calculator.ResultString());
                Misc.ProcessMessage(new CopiedToClipboard());
            }
            else
            {
                Misc.ProcessMessage(new NoDataToCopy());
            }
        }

        /// <summary>
        /// Copies the selected hydrate result table; only the composition and hydrate-properties
        /// tabs have copy text.
        /// </summary>
        private void ButtonHydratesCopyData_Click(object sender, RoutedEventArgs e)
        {
            var calculator = Calculator.HydrateCalculator;

            if (calculator.OutputValid)
            {
                if (tabItemHydratePhaseComposition.IsSelected)
                {
                    Clipboard.SetText(calculator.PhaseCompositionOutput.ToString());
                }
                else if (tabItemHydrateProperties.IsSelected)
                {
                    Clipboard.SetText(calculator.HydratePropertiesOutput.ToString());
                }
                else
                {
                    // The phase properties tab has no copy text, so it reports that there is
                    // nothing to copy.
                    Misc.ProcessMessage(new NoDataToCopy());
                    return;
                }

                Misc.ProcessMessage(new CopiedToClipboard());
            }
            else
            {
                Misc.ProcessMessage(new NoDataToCopy());
            }
        }

        private void TextBoxSolidsTemperature_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                buttonSolidsCalculate.Focus();
            }
        }

        /// <summary>
        /// Changing the solids type updates the input rows and clears old solubility values.
        /// </summary>
        private void ComboBoxSolidType_DropDownClosed(object sender, EventArgs e)
        {
            ToggleSolidInputsVisibility();
        }

        private void InfoButtonTransportModel_Click(object sender, RoutedEventArgs e)
        {
            var button = sender as WpfControls.InfoButton;
            var model = comboBoxTransportModel.SelectedItem as TransportModel;

            button.MessageBody = model.Description;
            button.MessageTitle = "Transport Model: " + model.Name;
        }

        private void MenuSave_Click(object sender, RoutedEventArgs e)
        {
            CustomMixtureSave();
        }

        private void MenuSaveAs_Click(object sender, RoutedEventArgs e)
        {
            CustomMixtureSaveAs();
        }

        /// <summary>
        /// Opens Preferences. When the dialog asks for a restart, the window is closed with the
        /// restart flag set.
        /// </summary>
        private void MenuPreferences_Click(object sender, RoutedEventArgs e)
        {
            var dialog = new PreferencesWindow { Owner = this };
            dialog.ShowDialog();

            // Without a restart request nothing else happens.
            if (!dialog.RestartRequested)
            {
                return;
            }

            // Window_Closing reads the flag while Close runs. The finally block clears it, so a
            // close cancelled by the user or by a failed restart does not leave a restart pending.
            restartRequested = true;
            try
            {
                Close();
            }
            finally
            {
                restartRequested = false;
            }
        }

        /// <summary>
        /// Saves all user data through the calculator.
        /// </summary>
        private void MenuSaveSettings_Click(object sender, RoutedEventArgs e)
        {
            Calculator.SaveUserData();
        }

        /// <summary>
        /// Imports a text or JSON mixture file, starting in the folder used last time. If that
        /// folder is gone, the user data directory is used.
        /// </summary>
        private void MenuImportMixture_Click(object sender, RoutedEventArgs e)
        {
            var initialDirectory = Directory.Exists(Calculator.LastMixtureLoadDirectory) ? Calculator.LastMixtureLoadDirectory : TFCalculator.UserDataDirectory;

            var dialog = new OpenFileDialog
            {
                InitialDirectory = initialDirectory,
                DefaultExt = ".json",
                Filter = "All supported files (*.txt;*.json)|*.txt;*.json|Text files (*.txt)|*.txt|JSON files (*.json)|*.json"
            };

            // ReSharper disable once PossibleInvalidOperationException
            if ((bool)dialog.ShowDialog())
            {
                // The folder is remembered after the import call, whatever its result, and the
                // mixture controls are refreshed for the new name.
                Calculator.ImportMixture(dialog.FileName);
                Calculator.LastMixtureLoadDirectory = Path.GetDirectoryName(dialog.FileName);

                ToggleMixtureControls();
                Misc.ProcessMessages(Calculator.Messages);
            }
        }

        /// <summary>
        /// Picks a folder with the Windows Forms dialog and imports a custom case from it through
        /// COPUtilities.TryImportCase.
        /// </summary>
        private void MenuImportCustomCase_Click(object sender, RoutedEventArgs e)
        {
            var dialog = new System.Windows.Forms.FolderBrowserDialog
            {
                Description = "Select folder containing custom case files",
                SelectedPath = Directory.Exists(Calculator.LastCustomCaseLoadDirectory) ? Calculator.LastCustomCaseLoadDirectory : TFCalculator.UserDataDirectory,
            };

            if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // The folder is remembered even when the import fails. The button state is
                // refreshed only on success.
                var success = COPUtilities.TryImportCase(Calculator, dialog.SelectedPath);
                Calculator.LastCustomCaseLoadDirectory = dialog.SelectedPath;
                Misc.ProcessMessages(Calculator.Messages);

                if (success)
                {
                    ToggleEnabledButtons();
                }
            }
        }

        private void MenuReset_Click(object sender, RoutedEventArgs e)
        {
            Reset();
        }

        /// <summary>
        /// Opens the user data folder in Explorer, creating it first if needed. Any failure is
        /// shown as a message.
        /// </summary>
        private void MenuOpenUserData_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The path is quoted so folder names with spaces reach Explorer as one argument.
                Directory.CreateDirectory(TFCalculator.UserDataDirectory);
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(
                    "explorer.exe",
                    $"\"{TFCalculator.UserDataDirectory}\"")
                {
                    UseShellExecute = true,
                });
            }
            catch (Exception ex)
            {
                MessageBox.Show(
                    "Unable to open user data folder." + Environment.NewLine + Environment.NewLine + ex.Message,
                    "ThermoFAST Desktop",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// After confirmation, deletes the settings, models and units files, then resets the
        /// session and display precision to their defaults.
        /// </summary>
        private void MenuDeleteUserPreferences_Click(object sender, RoutedEventArgs e)
        {
            var result = Misc.ProcessMessage(new ConfirmDeleteUserPreferences());

            if (result == MessageBoxResult.Yes)
            {
                // File.Delete does not throw for a file that is already missing, so only real
                // failures, such as locked files, reach the catch.
                var filesToRemove = new[] { TFCalculator.UserSettingsFile, TFCalculator.UserModelsFile, TFCalculator.UserUnitsFile };
                foreach (var f in filesToRemove)
                {
                    try
                    {
                        File.Delete(f);
                    }
                    catch
                    {
                        Misc.ProcessMessage(new FileDeletionError(f));
                        // A failure stops the method at once: later files are kept, and the reset
                        // below does not run.
                        return;
                    }
                }

                Reset();
                Calculator.ResetWarnings();
                // Display precision is reset to 5 along with the other preferences.
                Validation.DisplayPrecision = 5;
            }
        }

        /// <summary>
        /// Asks for confirmation, then deletes user component sets and shows any messages.
        /// </summary>
        private void MenuDeleteUserComponentSets_Click(object sender, RoutedEventArgs e)
        {
            // Confirm deletion
            var result = Misc.ProcessMessage(new ConfirmDeleteUserComponentSets());

            if (result == MessageBoxResult.Yes)
            {
                DeleteUserComponentSets();
                Misc.ProcessMessages(Calculator.Messages);
            }
        }

        /// <summary>
        /// The calculator removes the sets. Every tab is cleared and every control refreshed,
        /// because mixtures may have used those sets.
        /// </summary>
        private void DeleteUserComponentSets()
        {
            // Remove from ComponentSets
            Calculator.DeleteUserComponentSets();

            ClearAllTabs();
            ToggleMixtureControls();
            ToggleComponentSetButtons();
            ToggleEnabledButtons();
            ToggleNormalisationVisible();
        }

        /// <summary>
        /// Clears the mixture's component attribute overrides and saves user data straight away.
        /// </summary>
        private void MenuDeleteUserOverrides_Click(object sender, RoutedEventArgs e)
        {
            var result = Misc.ProcessMessage(new ConfirmDeleteUserOverrides());

            if (result == MessageBoxResult.Yes)
            {
                Calculator.UserMixture.ClearComponentAttributeOverrides();
                Calculator.SaveUserData();
            }
        }

        /// <summary>
        /// After confirmation, deletes every user file and user folder, then resets the session as
        /// if it were a first run.
        /// </summary>
        private void MenuDeleteAllUserData_Click(object sender, RoutedEventArgs e)
        {
            var result = Misc.ProcessMessage(new ConfirmDeleteAllUserData());

            if (result == MessageBoxResult.Yes)
            {
                // When the directory is missing, the deletion is skipped, but the session is still
                // reset.
                if (Directory.Exists(TFCalculator.UserDataDirectory))
                {
                    // Settings and override files go first. The directory itself is kept, only
                    // emptied.
                    var filesToRemove = new[]
                    {
                        TFCalculator.UserSettingsFile,
                        TFCalculator.UserModelsFile,
                        TFCalculator.UserUnitsFile,
                        TFCalculator.ComponentPropertyOverridesFile,
                        TFCalculator.ComponentFlagOverridesFile,
                        TFCalculator.IdealHeatCapacityOverridesFile
                    };
                    foreach (var f in filesToRemove)
                    {
                        try
                        {
                            File.Delete(f);
                        }
                        catch
                        {
                            Misc.ProcessMessage(new FileDeletionError(f));
                            // The first failed deletion shows a message and stops, leaving the
                            // remaining files and folders in place.
                            return;
                        }
                    }

                    // Folders are deleted recursively, and only when they exist.
                    var dirsToRemove = new[]
                    {
                        TFCalculator.CustomFluidsDirectory,
                        TFCalculator.CustomComponentSetsDirectory,
                        TFCalculator.PseudocomponentSetsDirectory,
                        TFCalculator.CustomBipSetDirectory,
                        TFCalculator.TuningSfeDatasetDirectory,
                        TFCalculator.TuningVleDatasetDirectory,
                        TFCalculator.DocumentsDirectory
                    };
                    foreach (var d in dirsToRemove)
                    {
                        try
                        {
                            if (Directory.Exists(d))
                            {
                                Directory.Delete(d, true);
                            }
                        }
                        catch
                        {
                            Misc.ProcessMessage(new FolderDeletionError(d));
                            return;
                        }
                    }

                    // Treated like a new directory again, so the next close asks whether to keep
                    // settings.
                    createdUserDirectory = true;
                }

                // The session is rebuilt from defaults, and the component sets and mixture list
                // are reread from the now-empty folders.
                Reset();
                Calculator.ResetWarnings();
                Calculator.RefreshUserComponentSets();

                Misc.ProcessMessages(Calculator.Messages);
                Validation.DisplayPrecision = 5;
                Calculator.RefreshMixtures();
                ToggleComponentSetButtons();
            }
        }

        private void ButtonMixtureSave_Click(object sender, RoutedEventArgs e)
        {
            CustomMixtureSave();
        }

        private void ButtonMixtureSaveAs_Click(object sender, RoutedEventArgs e)
        {
            CustomMixtureSaveAs();
        }

        private void ButtonMixtureDelete_Click(object sender, RoutedEventArgs e)
        {
            DeleteCurrentMixture();
        }

        /// <summary>
        /// Saves the current model choices as the default models file, when a user data directory
        /// is available.
        /// </summary>
        private void ButtonModelsSave_Click(object sender, RoutedEventArgs e)
        {
            if (!UserDataAvailable)
            {
                return;
            }

            Directory.CreateDirectory(TFCalculator.UserDataDirectory);
            Calculator.UserModels.Save(TFCalculator.UserModelsFile);
        }

        private void ButtonFluidMixtureDelete_Click(object sender, RoutedEventArgs e)
        {
            DeleteCurrentMixture();
        }

        /// <summary>
        /// Opens the create-set context menu under the add button on a normal left click.
        /// </summary>
        private void ButtonComponentSetCreate_Click(object sender, RoutedEventArgs e)
        {
            if (componentSetCreateContextMenu == null)
            {
                return;
            }

            // Show the menu just below the add button
            componentSetCreateContextMenu.PlacementTarget = buttonComponentSetCreate;
            componentSetCreateContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
            // Placement and target are set each time, so the menu always opens just below the
            // button.
            componentSetCreateContextMenu.IsOpen = true;
        }

        /// <summary>
        /// Pseudocomponent sets open the pseudocomponent editor and custom sets open the custom set
        /// window. Built-in sets have edit disabled.
        /// </summary>
        private void ButtonComponentSetEdit_Click(object sender, RoutedEventArgs e)
        {
            var componentSet = Calculator.ComponentSet;
            if (componentSet is PseudocomponentSet)
            {
                OpenPseudocomponentViewWindow();
            }
            else if (componentSet is CustomComponentSet customComponentSet)
            {
                OpenCustomComponentSetWindow(customComponentSet);
            }
        }

        private void ButtonComponentSetDelete_Click(object sender, RoutedEventArgs e)
        {
            DeleteSelectedComponentSet();
        }

        private void MenuCreatePseudocomponentSet_Click(object sender, RoutedEventArgs e)
        {
            OpenPseudocomponentViewWindow();
        }

        private void MenuCreateCustomComponentSet_Click(object sender, RoutedEventArgs e)
        {
            OpenCustomComponentSetWindow(null);
        }

        /// <summary>
        /// Deletes the current named mixture after confirmation, then loads the default mixture.
        /// </summary>
        private void DeleteCurrentMixture()
        {
            var mixtureName = Calculator.CustomMixture;
            if (mixtureName == MixtureList.DefaultMixture)
            {
                return;
            }

            var result = Misc.ProcessMessage(new ConfirmDeleteMixture(mixtureName));
            if (result != MessageBoxResult.Yes)
            {
                return;
            }

            // The name is removed from the list first, and then the default mixture is loaded in
            // its place.
            Calculator.Mixtures.Remove(mixtureName);
            Calculator.LoadMixture(MixtureList.DefaultMixture);
            Misc.ProcessMessages(Calculator.Messages);

            ToggleMixtureControls();
            ToggleEnabledButtons();
            ToggleNormalisationVisible();
        }

        // Matching is case-insensitive.
        private List<string> GetMixturesUsingComponentSet(IComponentSet<PureFluid.Component> componentSet)
        {
            // Finds saved mixtures whose files refer to the set by name, ignoring case. A null set
            // gives an empty list.
            var dependentMixtures = new List<string>();
            if (componentSet == null)
            {
                return dependentMixtures;
            }

            var componentSetName = componentSet.Name;
            // Works on a snapshot of the names, so the list can change while files are being read.
            foreach (var mixtureName in Calculator.Mixtures.Items.ToList())
            {
                if (string.Equals(mixtureName, MixtureList.DefaultMixture, StringComparison.OrdinalIgnoreCase))
                {
                    continue;
                }

                var mixtureFileName = Calculator.Mixtures.GetFileName(mixtureName);
                // The default mixture and names whose file is missing are skipped, not counted as
                // users of the set.
                if (string.IsNullOrWhiteSpace(mixtureFileName) || !File.Exists(mixtureFileName))
                {
                    continue;
                }

                if (MixtureUsesComponentSet(mixtureFileName, componentSetName))
                {
                    dependentMixtures.Add(mixtureName);
                }
            }

            return dependentMixtures;
        }

        /// <summary>
        /// Chooses the file parser by extension. Any other extension is tried as JSON and then as
        /// tab-separated text.
        /// </summary>
        private bool MixtureUsesComponentSet(string fileName, string componentSetName)
        {
            var extension = Path.GetExtension(fileName);
            if (string.Equals(extension, ".json", StringComparison.OrdinalIgnoreCase))
            {
                return JsonMixtureUsesComponentSet(fileName, componentSetName);
            }

            if (string.Equals(extension, ".txt", StringComparison.OrdinalIgnoreCase))
            {
                return TsvMixtureUsesComponentSet(fileName, componentSetName);
            }

            // Fallback for unknown extensions - try JSON first, then legacy TSV.
            return JsonMixtureUsesComponentSet(fileName, componentSetName) || TsvMixtureUsesComponentSet(fileName, componentSetName);
        }

        /// <summary>
        /// Reads only what the dependency check needs from a saved JSON mixture: the componentSet
        /// field of each entry in components. Other fields are ignored. Unreadable, inaccessible or
        /// malformed files count as not using the set.
        /// </summary>
        private bool JsonMixtureUsesComponentSet(string fileName, string componentSetName)
        {
            try
            {
                var json = File.ReadAllText(fileName);
                if (string.IsNullOrWhiteSpace(json))
                {
                    return false;
                }

                using (var stream = new MemoryStream(Encoding.UTF8.GetBytes(json)))
                {
                    var serializer = new DataContractJsonSerializer(typeof(SavedMixtureData));
                    // An empty file, an object of another shape or a file with no components array
                    // counts as not using the set.
                    if (!(serializer.ReadObject(stream) is SavedMixtureData parsed) || parsed.Components == null)
                    {
                        return false;
                    }

                    // For example, {"components":[{"componentSet":"my set"}]} matches a set named
                    // "My Set", because the comparison ignores case.
                    return parsed.Components.Any(component => string.Equals(component.ComponentSet, componentSetName, StringComparison.OrdinalIgnoreCase));
                }
            }
            catch (IOException)
            {
                return false;
            }
            catch (UnauthorizedAccessException)
            {
                return false;
            }
            catch (SerializationException)
            {
                return false;
            }
        }

        /// <summary>
        /// Scans a tab-separated mixture file line by line for a row whose fourth field names the
        /// set. It stops at the first match.
        /// </summary>
        private bool TsvMixtureUsesComponentSet(string fileName, string componentSetName)
        {
            try
            {
                using (var sr = new StreamReader(fileName))
                {
                    // An empty file has no header and no rows, so it cannot refer to the set.
                    if (sr.Peek() < 0)
                    {
                        return false;
                    }

                    // Skip the header line
                    sr.ReadLine();

                    // Blank lines and rows with fewer than four fields are skipped.
                    while (sr.Peek() >= 0)
                    {
                        var line = sr.ReadLine();
                        if (string.IsNullOrWhiteSpace(line))
                        {
                            continue;
                        }

                        var split = line.Split('\t');
                        // Field index 3 is the component set column. A row with "My Set" there
                        // matches "my set".
                        if (split.Length >= 4 && string.Equals(split[3], componentSetName, StringComparison.OrdinalIgnoreCase))
                        {
                            return true;
                        }
                    }
                }
            }
            catch (IOException)
            {
                return false;
            }
            catch (UnauthorizedAccessException)
            {
                return false;
            }

            return false;
        }

        /// <summary>
        /// Deletes the selected non-built-in set together with every saved mixture that uses it.
        /// The set's file is deleted before anything changes in memory.
        /// </summary>
        private void DeleteSelectedComponentSet()
        {
            // Selection should not be builtin
            if (Calculator.ComponentSet is BuiltinComponentSet)
            {
                return;
            }

            // Dependent mixtures are found before asking, so the confirmation can list the
            // mixtures that will be removed.
            var dependentMixtures = GetMixturesUsingComponentSet(Calculator.ComponentSet);
            var result = Misc.ProcessMessage(new ConfirmDeleteComponentSet(Calculator.ComponentSet.Name, dependentMixtures));
            if (result != MessageBoxResult.Yes)
            {
                return;
            }

            // If the file cannot be deleted, the method stops before removing anything in memory,
            // so the list and disk stay in step.
            if (!TryDeleteComponentSetFile(Calculator.ComponentSet))
            {
                return;
            }

            // Checked before the names are removed, because the current mixture name may be one of
            // them.
            var removedActiveMixture = dependentMixtures.Any(mixture => string.Equals(mixture, Calculator.CustomMixture, StringComparison.OrdinalIgnoreCase));
            foreach (var mixtureName in dependentMixtures)
            {
                Calculator.Mixtures.Remove(mixtureName);
            }

            // If the open mixture was removed, the default mixture is loaded in its place.
            if (removedActiveMixture)
            {
                Calculator.LoadMixture(MixtureList.DefaultMixture);
                Misc.ProcessMessages(Calculator.Messages);
            }

            // The set is removed and the selection moves to the built-in all-pure-components set,
            // so the combo box never points at a deleted set.
            Calculator.ComponentSets.Remove(Calculator.ComponentSet);
            Calculator.ComponentSet = Calculator.ComponentSets.FromName(Dll.ComponentSet.AllPureComponents.Name);

            // The current selection may have held members of the deleted set, so the Fluid tab is
            // cleared.
            ClearFluidsTab();
            ToggleEnabledButtons();
            ToggleNormalisationVisible();
            ToggleComponentSetButtons();
        }

        // Returns true on success - including when there is no persisted file backing the selected set.
        private bool TryDeleteComponentSetFile(IComponentSet<PureFluid.Component> componentSet)
        {
            // Custom sets are stored as .json in their folder and pseudocomponent sets as .txt in
            // theirs.
            string filePath = null;

            if (componentSet is CustomComponentSet)
            {
                filePath = Path.Combine(TFCalculator.CustomComponentSetsDirectory, componentSet.Name + ".json");
            }
            else if (componentSet is PseudocomponentSet)
            {
                filePath = Path.Combine(TFCalculator.PseudocomponentSetsDirectory, componentSet.Name + ".txt");
            }

            // A set of any other type has no known file, so false is returned and the deletion is
            // abandoned.
            if (string.IsNullOrEmpty(filePath))
            {
                return false;
            }

            // A set with no file on disk counts as deleted.
            if (!File.Exists(filePath))
            {
                return true;
            }

            try
            {
                File.Delete(filePath);
                return true;
            }
            catch (Exception)
            {
                Misc.ProcessMessage(new FileDeletionError(filePath));
                return false;
            }
        }

        /// <summary>
        /// Records the mixture selected when the list opens. The SelectedItem binding may change
        /// the calculator's mixture name before the list closes.
        /// </summary>
        private void ComboBoxCustomMixture_DropDownOpened(object sender, EventArgs e)
        {
            lastMixtureSelected = (string)((System.Windows.Controls.ComboBox)sender).SelectedItem;
        }

        /// <summary>
        /// Loads a mixture only when the drop-down closes with a name different from the one it
        /// opened with. Reselecting the same mixture does nothing.
        /// </summary>
        private void ComboBoxCustomMixture_DropDownClosed(object sender, EventArgs e)
        {
            // If a new mixture has been selected, reload it
            if (Calculator.CustomMixture != lastMixtureSelected)
            {
                // The binding has already put the new name in CustomMixture, so loading that name
                // brings in the chosen file.
                Calculator.LoadMixture(Calculator.CustomMixture);
                Misc.ProcessMessages(Calculator.Messages);

                ToggleMixtureControls();
                ToggleEnabledButtons();
            }
        }

        /// <summary>
        /// Opens the binary-parameter editor for the current equation of state family. It needs at
        /// least two mixture components and a user feed the DLL accepts.
        /// </summary>
        private void ButtonMixingRule_Click(object sender, RoutedEventArgs e)
        {
            if (Calculator.UserMixture.Count < 2)
            {
                Misc.ProcessMessage(new NeedAtLeastTwoComponents());
                return;
            }

            FluidModelType modelType = Calculator.UserModels.FluidModel.Type;

            // The notice is shown once. Answering No stops here and leaves the notice on for the
            // next attempt; any other answer continues and switches it off.
            if (Calculator.ShowBipEditWarning)
            {
                var result = Misc.ProcessMessage(new UserBipNotice());
                if (result == MessageBoxResult.No)
                {
                    return;
                }

                Calculator.ShowBipEditWarning = false;
            }

            // Passing false pushes the feed without the calculator's usual warning. If the DLL
            // rejects it, a model error is shown and no editor opens.
            if (!Calculator.TrySetDllUserFeed(false))
            {
                Misc.ProcessMessage(new DllModelError());
                return;
            }

            // Cubic, CPA, quantum-corrected and Helmholtz models each have their own editor
            // window.
            if (modelType == FluidModelType.Cubic)
            {
                var dialog = new CubicBipWindow(Calculator);
                dialog.ShowDialog();
            }
            else if (modelType == FluidModelType.Cpa)
            {
                var dialog = new CpaBipWindow(Calculator);
                dialog.ShowDialog();
            }
            else if (modelType == FluidModelType.Qcc)
            {
                var dialog = new QccBipWindow(Calculator);
                dialog.ShowDialog();
            }
            else if (modelType == FluidModelType.Hlm)
            {
                var dialog = new HelmholtzBinaryWindow(Calculator);
                dialog.ShowDialog();
            }
            else
            {
                // Other model types get a message and return before mixtureChanged is set, so
                // nothing is marked dirty.
                MessageBox.Show("This functionality is currently only available for cubic models.", "Not Supported", MessageBoxButton.OK, MessageBoxImage.Error);

                return;
            }

            mixtureChanged = true;
        }

        /// <summary>
        /// Opens the ECS parameter editor, with the same two-component and DLL feed checks as the
        /// mixing-rule button.
        /// </summary>
        private void ButtonViewEditEcsBips_Click(object sender, RoutedEventArgs e)
        {
            if (Calculator.UserMixture.Count < 2)
            {
                Misc.ProcessMessage(new NeedAtLeastTwoComponents());
                return;
            }

            if (!Calculator.TrySetDllUserFeed(false))
            {
                Misc.ProcessMessage(new DllModelError());
                return;
            }

            var dialog = new EcsBipWindow(Calculator);
            dialog.ShowDialog();

            mixtureChanged = true;
        }

        /// <summary>
        /// After an equation of state change, the feed is pushed and binary attributes refreshed
        /// for the new model before the mixture is marked dirty.
        /// </summary>
        private void ComboBoxEosModel_DropDownClosed(object sender, EventArgs e)
        {
            // Skip the user warning as they can't override the model determination with interacting with the ECS model
            Calculator.TrySetDllUserFeed(false);
            // Binary attributes are model-specific, so they are refreshed for the newly chosen
            // model.
            Calculator.UserMixture.RefreshBinaryAttributes();
            mixtureChanged = true;
        }

        private void ComboBoxSolidModel_DropDownClosed(object sender, EventArgs e)
        {
            mixtureChanged = true;
        }

        private void ButtonViewComponentProperties_Click(object sender, RoutedEventArgs e)
        {
            OpenComponentPropertiesWindow();
        }

        private void ButtonViewPrecipitationCurve_Click(object sender, RoutedEventArgs e)
        {
            OpenPrecipitationCurveWindow();
        }

        private void ButtonViewSolubilityCurve_Click(object sender, RoutedEventArgs e)
        {
            OpenSolubilityCurveWindow();
        }

        private void ButtonViewFreezingPropensity_Click(object sender, RoutedEventArgs e)
        {
            OpenFreezingPropensityWindow();
        }

        /// <summary>
        /// Pastes a composition as on the Composition tab, and also marks the mixture dirty.
        /// </summary>
        private void ButtonFluidPaste_Click(object sender, RoutedEventArgs e)
        {
            var s = Clipboard.GetText();
            if (s != "")
            {
                Calculator.UserMixture.PopulateFromString(s);
                Calculator.UpdateSelectedComponentsFromUserMixture();

                Misc.ProcessMessages(Calculator.Messages);
                ToggleEnabledButtons(Calculator.UserMixture.TotalWeight);
                ToggleNormalisationVisible();

                mixtureChanged = true;
            }
        }

        /// <summary>
        /// The ortho-para hydrogen calculator is opened modeless with Show, so a second click only
        /// focuses it while it is loaded.
        /// </summary>
        private void MenuOrthoParaCalculator_Click(object sender, RoutedEventArgs e)
        {
            if (equilibriumHydrogenWindow == null || !equilibriumHydrogenWindow.IsLoaded)
            {
                equilibriumHydrogenWindow = new EquilibriumHydrogenWindow(Calculator);
                equilibriumHydrogenWindow.Show();
            }

            equilibriumHydrogenWindow.Focus();
        }

        private void MenuPseudocomponentEditor_Click(object sender, RoutedEventArgs e)
        {
            OpenPseudocomponentViewWindow();
        }

        /// <summary>
        /// Opens the experimental data viewer as a modal window the same size and state as this
        /// one.
        /// </summary>
        private void MenuExperimentalDataViewer_Click(object sender, RoutedEventArgs e)
        {
            // When this window is maximised, its normal size comes from RestoreBounds, so
            // un-maximising the viewer gives it a sensible size.
            var startMaximized = WindowState == WindowState.Maximized;

            var window = new ExperimentalDataWindow(Calculator)
            {
                Owner = this,
                Width = startMaximized ? RestoreBounds.Width : ActualWidth,
                Height = startMaximized ? RestoreBounds.Height : ActualHeight,
                WindowState = WindowState,
                ShowInTaskbar = false
            };

            // The viewer can ask for tuning. The tuning window is then owned by the viewer, so it
            // opens in front of it.
            window.TuneModelParametersRequested += (source, args) =>
            {
                OpenTuningWindow(window);
            };

            window.ShowDialog();
        }

        /// <summary>
        /// Opens the tuning window owned by this window.
        /// </summary>
        private void MenuTuneModelParameters_Click(object sender, RoutedEventArgs e)
        {
            OpenTuningWindow(this);
        }

        /// <summary>
        /// Hosts the single reusable TuningView in a new modal window owned by the given window.
        /// </summary>
        private void OpenTuningWindow(Window owner)
        {
            // Pending edits are pushed first, so the built-in component count and the binary
            // attributes come from the current mixture.
            UpdateFluidComponents();

            // Tuning needs at least two built-in components; pseudocomponents and user components
            // are not counted.
            if (Calculator.UserMixture.BuiltinComponentCount < 2)
            {
                Misc.ProcessMessage(new TuningNeedsMixtureComponents());
                return;
            }

            // Binary attributes are refreshed so the tuning view starts from the current model's
            // values.
            Calculator.UserMixture.RefreshBinaryAttributes();

            // The view is created once and kept, so its state carries over from one opening to the
            // next. Prepare updates it for each new opening.
            if (tuningView == null)
            {
                tuningView = new TuningView(Calculator, UserDataAvailable);
            }

            tuningView.Prepare();

            var tuningWindow = new Window
            {
                Title = "ThermoFAST: Tune model parameters",
                Owner = owner,
                WindowStartupLocation = WindowStartupLocation.CenterOwner,
                ShowInTaskbar = false,
                Width = 850,
                Height = 625,
                MinWidth = 580,
                MinHeight = 540,
                Content = tuningView
            };

            // The finally block sets Content to null even if ShowDialog throws. A WPF element can
            // have only one parent, so the kept view must be detached before another window can
            // host it.
            try
            {
                tuningWindow.ShowDialog();
            }
            finally
            {
                // Detach view from transient view
                tuningWindow.Content = null;
            }
        }

        /// <summary>
        /// Pending edits are pushed before any side-panel tab switch, so the tab that opens works
        /// on the current mixture. The button's Content string is the lookup key.
        /// </summary>
        private void SelectSidePanelTab_Click(object sender, RoutedEventArgs e)
        {
            UpdateFluidComponents();
            SelectMainTab(((WpfControls.SidePanelButton)sender).Content as string);
        }

        private void MenuComponentPropertiesViewer_Click(object sender, RoutedEventArgs e)
        {
            OpenComponentPropertiesWindow();
        }

        private void MenuPhaseEnvelopeCalculator_Click(object sender, RoutedEventArgs e)
        {
            OpenPhaseEnvelopeWindow();
        }

        private void MenuThermodynamicFactorCalculator_Click(object sender, RoutedEventArgs e)
        {
            OpenThermodynamicFactorWindow();
        }

        private void MenuInhibitorCalculator_Click(object sender, RoutedEventArgs e)
        {
            OpenInhibitorCalculatorWindow();
        }

        private void MenuSolidPrecipitationCurve_Click(object sender, RoutedEventArgs e)
        {
            OpenPrecipitationCurveWindow();
        }

        private void MenuSolubilityCurve_Click(object sender, RoutedEventArgs e)
        {
            OpenSolubilityCurveWindow();
        }

        private void MenuFreezingPropensityCalculator_Click(object sender, RoutedEventArgs e)
        {
            OpenFreezingPropensityWindow();
        }

        private void MenuHydrateEquilibriumCurve_Click(object sender, RoutedEventArgs e)
        {
            OpenHydrateEquilibriumCurveWindow();
        }

        private void InfoButtonWaterActivity_Click(object sender, RoutedEventArgs e)
        {
            var button = sender as WpfControls.InfoButton;

            button.MessageTitle = "Water Activity";
            button.MessageBody = "The water activity is used to account for the inhibitive effects of any electrolyte solution present in the fluid. For pure water, the activity is 1. The Inhibitor Calculator can be used to estimate the activity for certain electrolytes" + "\n" + "Note: the influence of any thermodynamic inhibitors (e.g. MEG, Methanol) is already captured by the fluid equation of state, and should not be accounted for here.";
        }

        private void MenuDZ2023_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start("https://doi.org/10.1039/D3CP01465G");
        }

        private void MenuModelSources_Click(object sender, RoutedEventArgs e)
        {
            Calculator.UserMixture.RefreshModelSources();
            OpenModelSourcesWindow();
        }

        private void ButtonFlashLiteratureSources_Click(object sender, RoutedEventArgs e)
        {
            Calculator.UserMixture.RefreshModelSources();
            OpenModelSourcesWindow();
        }

        /// <summary>
        /// Starts the diffusion calculator from the current flash pressure and temperature.
        /// </summary>
        private void ButtonDiffusionCoefficient_Click(object sender, RoutedEventArgs e)
        {
            OpenThermodynamicFactorWindow(Calculator.FlashCalculator.Pressure, Calculator.FlashCalculator.Temperature);
        }

        /// <summary>
        /// Any edit to a flash input hides the results, so old numbers are never shown next to new
        /// inputs. The calculator's output remains valid, so Copy Data still works. A change of
        /// units, which converts the pressure and temperature in their boxes, is no edit.
        /// </summary>
        private void TextBoxFlashPressure_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (textBoxFlashPressure.IsKeyboardFocusWithin) gridFlashOutput.Visibility = Visibility.Hidden;
        }

        private void TextBoxFlashEnthalpy_TextChanged(object sender, TextChangedEventArgs e)
        {
            gridFlashOutput.Visibility = Visibility.Hidden;
        }

        private void TextBoxFlashInternalEnergy_TextChanged(object sender, TextChangedEventArgs e)
        {
            gridFlashOutput.Visibility = Visibility.Hidden;
        }

        private void TextBoxFlashEntropy_TextChanged(object sender, TextChangedEventArgs e)
        {
            gridFlashOutput.Visibility = Visibility.Hidden;
        }

        private void TextBoxFlashDensity_TextChanged(object sender, TextChangedEventArgs e)
        {
            gridFlashOutput.Visibility = Visibility.Hidden;
        }

        private void TextBoxFlashTemperature_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (textBoxFlashTemperature.IsKeyboardFocusWithin) gridFlashOutput.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// Solids and hydrate input edits hide their outputs in the same way.
        /// </summary>
        private void TextBoxSolidsPressure_TextChanged(object sender, TextChangedEventArgs e)
        {
            HideSolidOutputs();
        }

        private void TextBoxSolidsTemperature_TextChanged(object sender, TextChangedEventArgs e)
        {
            HideSolidOutputs();
        }

        private void TextBoxHydratesPressure_TextChanged(object sender, TextChangedEventArgs e)
        {
            //Must ensure that any subsequent calculation is redone
            if (textBoxHydratesPressure.IsKeyboardFocusWithin) gridHydratesOutput.Visibility = Visibility.Hidden;
        }

        private void TextBoxHydratesTemperature_TextChanged(object sender, TextChangedEventArgs e)
        {
            //Must ensure that any subsequent calculation is redone
            if (textBoxHydratesTemperature.IsKeyboardFocusWithin) gridHydratesOutput.Visibility = Visibility.Hidden;
        }

        private void TextBoxWaterActivity_TextChanged(object sender, TextChangedEventArgs e)
        {
            gridHydratesOutput.Visibility = Visibility.Hidden;
        }

        private void ComboBoxSolidTabModel_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            HideSolidOutputs();
        }

        private void ComboBoxHydrateTabModel_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            gridHydratesOutput.Visibility = Visibility.Hidden;
        }

        private void ComboBoxHydrateTabFormation_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            gridHydratesOutput.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// Exports to the CAPE-OPEN data folder instead of the user data directory.
        /// </summary>
        private void MenuExportJsonCapeOpen_Click(object sender, RoutedEventArgs e)
        {
            ExportJson(TFCalculator.CapeOpenDataDirectory);
        }

        private void MenuExportJson_Click(object sender, RoutedEventArgs e)
        {
            ExportJson();
        }

        private void CheckBoxUseLegacyVB_CheckedChanged(object sender, RoutedEventArgs e)
        {
            mixtureChanged = true;
        }

        private void ComboBoxHydrateModel_DropDownClosed(object sender, EventArgs e)
        {
            mixtureChanged = true;
        }

        private void ComboBoxHydrateType_DropDownClosed(object sender, EventArgs e)
        {
            mixtureChanged = true;
        }

        private void ComboBoxTransportModel_DropDownClosed(object sender, EventArgs e)
        {
            ToggleEcsBipButtonVisibility();
            mixtureChanged = true;
        }

        private void InfoButtonFlashThermodynamicFactor_Click(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// The first click shows a notice that electrolyte work is separate from the main mixture.
        /// The flag is then cleared so later clicks open the calculator directly.
        /// </summary>
        private void ButtonElectrolytes_Click(object sender, RoutedEventArgs e)
        {
            if (Calculator.ShowElectrolytesNotice)
            {
                MessageBox.Show(this,
                    "Please note:\n\n" +
                    "1. Mixtures defined in the FLUID and COMPOSITION sections do not apply to this calculator\n\n" +
                    "2. Electrolyte specifications and outputs in this calculator are not accessible to other calculations within ThermoFAST\n\n" +
                    "3. The Ion Trio Model is currently limited to electrolytes with up to three ions",
                    "ThermoFAST: Electrolytes", MessageBoxButton.OK, MessageBoxImage.Information);
                Calculator.ShowElectrolytesNotice = false;
            }

            OpenIonTrioWindow();
        }

        private void MenuIonTrioCalculator_Click(object sender, RoutedEventArgs e)
        {
            OpenIonTrioWindow();
        }

        private void MenuIonTrioCurvesCalculator_Click(object sender, RoutedEventArgs e)
        {
            OpenIonTrioCurvesWindow();
        }

        // ReSharper restore InconsistentNaming

        [DataContract]
        private class SavedMixtureData
        {
            /// <summary>
            /// Only the field needed for the dependency check is declared.
            /// DataContractJsonSerializer ignores the other members of a saved mixture.
            /// </summary>
            [DataMember(Name = "components")]
            public List<SavedMixtureComponent> Components { get; set; }
        }

        /// <summary>
        /// Each component entry is read only for its componentSet name.
        /// </summary>
        [DataContract]
        private class SavedMixtureComponent
        {
            /// <summary>
            /// The JSON member names must match the saved files exactly. A different member name
            /// would leave the property null, and no mixture would be found using the set.
            /// </summary>
            [DataMember(Name = "componentSet")]
            public string ComponentSet { get; set; }
        }
    }
}
