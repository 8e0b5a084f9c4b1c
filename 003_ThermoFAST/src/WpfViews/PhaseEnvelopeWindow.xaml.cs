/*
 * Runs and displays phase envelope calculations. The Options tab binds its inputs to the
 * controller's shared calculator. Calculate commits any pending text and runs calculator.Run on a
 * worker task with a cancellation token and an optional progress callback. PlotPhaseEnvelope then
 * builds an OxyPlot model from either the boundary list or the bubble, dew and critical point
 * data. A row of check boxes under the plot shows or hides series, with solid, hydrate and fluid
 * group toggles for boundary maps, and the hidden series keys survive replotting until the output
 * is invalidated. Copy puts a PNG of the plot or the selected table's text on the clipboard.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Media;
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Series;
using OxyPlot.Wpf;
using ThermoFAST.Message;
using ThermoFAST.PhaseEnvelope;
using ThermoFAST.Utility;
using ThermoFAST.WpfControls;
using FontWeights = System.Windows.FontWeights;
using VerticalAlignment = System.Windows.VerticalAlignment;

namespace ThermoFAST.WpfViews
{
	/// <summary>
	/// Interaction logic for PhaseEnvelopeWindow.xaml
	/// </summary>
	public partial class PhaseEnvelopeWindow : Window
	{
		#region Constructors
		/// <summary>
		/// Supplies the user's units, the mixture and the message queue; ShowCalculationMessages
		/// drains messages that were queued during a run.
		/// </summary>
		readonly TFCalculator controller;
		/// <summary>
		/// The controller's calculator, kept for the window's lifetime; Window_Closed removes its
		/// PropertyChanged subscription.
		/// </summary>
		readonly Calculator calculator;
		/// <summary>
		/// Progress or busy window for the latest run; it can outlive the run when it keeps a
		/// progress log, so code checks IsLoaded before using it.
		/// </summary>
		BusyWindow? busyWindow;
		/// <summary>
		/// True from the start of a Calculate until its finally block; while set it blocks a second
		/// run, refuses closing and stops BusyWindow_Closed from refocusing this window.
		/// </summary>
		bool calculationRunning = false;
		/// <summary>
		/// Created for each run, then disposed and nulled in finally, so it is non-null only while
		/// a calculation is running.
		/// </summary>
		CancellationTokenSource? cancellation;

		/// <summary>
		/// The anonymous DataContext is set before InitializeComponent so that the XAML bindings to
		/// userUnits, mixture and envelopeCalculator resolve. Handlers are attached only after
		/// InitializeControls, so the initial values set there raise none of them.
		/// </summary>
		public PhaseEnvelopeWindow(TFCalculator controller)
		{
			this.controller = controller;
			calculator = controller.PhaseEnvelopeCalculator;
			DataContext = new
			{
				userUnits = controller.UserUnits,
				mixture = controller.UserMixture,
				envelopeCalculator = calculator,
			};

			InitializeComponent();
			// Tooltips state the same limits (1 and 2000, 2 and 129) that ButtonCalculate_Click
			// passes to CurveInput.CommitPointCount.
			textBoxMaximumPoints.ToolTip = CurveLimits.PointCountError(1, "Maximum points per boundary", 2000);
			textBoxSamplingPoints.ToolTip = CurveLimits.PointCountError(2, "Sampling points per axis", 129);
			InitializeControls();

			infoButtonEnvelopeType.Click += InfoButtonEnvelopeType_Click;
			comboBoxEnvelopeType.SelectionChanged += EnvelopeOptions_Changed;
			comboBoxPressureAxis.SelectionChanged += PressureAxis_Changed;
			calculator.PropertyChanged += Calculator_PropertyChanged;
			// Every option text box feeds EnvelopeOptions_Changed, which hides stale outputs once
			// an edit leaves a binding dirty.
			textBoxFixedPressure.TextChanged += EnvelopeOptions_Changed;
			textBoxFixedTemperature.TextChanged += EnvelopeOptions_Changed;
			textBoxMinimumPressure.TextChanged += EnvelopeOptions_Changed;
			textBoxMaximumPressure.TextChanged += EnvelopeOptions_Changed;
			textBoxMinimumTemperature.TextChanged += EnvelopeOptions_Changed;
			textBoxMaximumTemperature.TextChanged += EnvelopeOptions_Changed;
			textBoxMaximumPoints.TextChanged += EnvelopeOptions_Changed;
			textBoxSamplingPoints.TextChanged += EnvelopeOptions_Changed;
		}

		/// <summary>
		/// Collapses the WPF tab headers so that navigation goes only through the custom buttons.
		/// Fills the name-to-tab and name-to-button lookups that SelectTab and SelectDataTab read;
		/// their keys must match the strings passed to those methods.
		/// </summary>
		void InitializeControls()
		{
			Style hiddenTabHeaders = new Style();
			hiddenTabHeaders.Setters.Add(new Setter(VisibilityProperty, Visibility.Collapsed));
			tabControl.ItemContainerStyle = hiddenTabHeaders;
			tabControlData.ItemContainerStyle = hiddenTabHeaders;
			tabControlLookup.Add("Options", tabOptions);
			tabControlLookup.Add("Graph", tabGraph);
			tabControlLookup.Add("Data", tabData);
			tabControlDataLookup.Add("Critical Point", tabCriticalPoint);
			tabControlDataLookup.Add("Bubble Point Curve", tabBubblePointCurve);
			tabControlDataLookup.Add("Dew Point Curve", tabDewPointCurve);
			buttonLookup.Add("Options", buttonOptions);
			buttonLookup.Add("Graph", buttonGraph);
			buttonLookup.Add("Data", buttonData);
			buttonDataLookup.Add("Critical Point", buttonCriticalPoint);
			buttonDataLookup.Add("Bubble Point Curve", buttonBubblePointCurve);
			buttonDataLookup.Add("Dew Point Curve", buttonDewPointCurve);
			// currentButton must name a registered button before SelectTab runs, because SelectTab
			// deselects the current button first.
			currentButton = "Options";
			SelectTab("Options");
			// The critical point grid is shown only for vapour-liquid results, so solid-fluid
			// envelopes open on the bubble point curve instead.
			currentDataButton = "Critical Point";
			SelectDataTab(calculator.IsSolidFluid ? "Bubble Point Curve" : "Critical Point");
			dataGridCriticalPoint.ItemsSource = controller.PhaseEnvelopeCalculator.CriticalPointData.Items;
			dataGridBubblePointCurve.ItemsSource = controller.PhaseEnvelopeCalculator.BubblePointCurveData.Items;
			dataGridDewPointCurve.ItemsSource = controller.PhaseEnvelopeCalculator.DewPointCurveData.Items;
			dataGridBoundaries.ItemsSource = calculator.BoundaryPoints;
			UpdateSolidColumns();
		}

		/// <summary>
		/// Rebuilds the whole PlotModel from the calculator's current results each time it is
		/// called: after a run, on a pressure axis change, on a composition component change and
		/// after Copy. It ends by recreating the boundary toggles and making the outputs visible.
		/// </summary>
		void Populate()
		{
			// Sets up visual layout of the phase envelope
			PlotModel model = new PlotModel
			{
				IsLegendVisible = false,
				DefaultColors = new List<OxyColor>
				{
					OxyColor.FromArgb(255, 55, 126, 184),  // blue
					OxyColor.FromArgb(255, 228, 26, 28),   // red
					OxyColor.FromArgb(255, 77, 175, 74),   // green
					OxyColor.FromArgb(255, 152, 78, 163),  // purple
					OxyColor.FromArgb(255, 255, 127, 0),   // orange
					OxyColor.FromArgb(255, 255, 215, 0),   // yellow
					OxyColor.FromArgb(255, 166, 86, 40),   // brown
					OxyColor.FromArgb(255, 247, 129, 191), // pink
					OxyColor.FromArgb(255, 153, 153, 153), // grey
				}
			};
			// Composition maps put overall mole fraction on x and all other types put temperature
			// there. The doubled braces emit literal braces and the index is shown one-based, so
			// CompositionComponentIndex 0 is written as 𝑧_{1}.
			LinearAxis xAxis = new LinearAxis()
			{
				Position = AxisPosition.Bottom,
				Title = calculator.IsComposition
					? $"{calculator.CompositionComponentName} Overall Mole Fraction (𝑧_{{{calculator.CompositionComponentIndex + 1}}})"
					: $"𝑇 / {controller.UserUnits.TemperatureUnit.ShortName}",
				TitleFontSize = 14,
				FontSize = 14,
				IsPanEnabled = false
			};
			model.Axes.Add(xAxis);
			// A logarithmic axis is used only when the envelope type has a pressure axis and the
			// second combo entry, Logarithmic, is selected.
			Axis yAxis = calculator.HasPressureAxis && comboBoxPressureAxis.SelectedIndex == 1
				? new LogarithmicAxis()
				: new LinearAxis();
			yAxis.Position = AxisPosition.Left;
			yAxis.Title = calculator.IsTComposition ? $"𝑇 / {controller.UserUnits.TemperatureUnit.ShortName}" : $"𝑝 / {controller.UserUnits.PressureUnit.ShortName}";
			yAxis.TitleFontSize = 14;
			yAxis.FontSize = 14;
			yAxis.IsPanEnabled = false;
			model.Axes.Add(yAxis);
			// The title takes the first matching case in order: T-composition, P-composition, full
			// multiphase, solid-fluid, and vapour-liquid as the fallback.
			model.Title = calculator.IsTComposition
				? $"T-composition at p = {calculator.FixedPressure:G6} {controller.UserUnits.PressureUnit.ShortName}"
				: calculator.IsPComposition
					? $"P-composition at T = {calculator.FixedTemperature:G6} {controller.UserUnits.TemperatureUnit.ShortName}"
					: calculator.IsFullMultiphase
				? "Full Multiphase Boundaries"
				: calculator.IsSolidFluid
					? "Solid-Fluid Phase Envelope"
					: "Vapour-Liquid Phase Envelope";

			// Sets up lineseries data for bubble/dew curves
			if (calculator.IsBoundaryMap)
			{
				// Boundary maps get one line per boundary, and Tag carries the boundary type so
				// that PopulateBoundaryToggles puts all boundaries of one type under one toggle. A
				// single-point boundary gets a circle marker because a one-point line has no
				// segment to draw.
				foreach (PhaseBoundary boundary in calculator.Boundaries)
				{
					LineSeries series = new LineSeries
					{
						Title = $"{boundary.Index}: {boundary.Type}",
						Tag = boundary.Type,
						StrokeThickness = 2,
						MarkerType = boundary.Points.Count == 1 ? MarkerType.Circle : MarkerType.None,
						MarkerSize = 3
					};
					foreach (PhaseBoundaryPoint point in boundary.Points)
					{
						// T-composition puts temperature on y; P-composition and
						// pressure-temperature maps put pressure there.
						series.Points.Add(new DataPoint(
							calculator.IsComposition ? point.OverallMoleFraction : point.Temperature,
							calculator.IsTComposition ? point.Temperature : point.Pressure));
					}
					model.Series.Add(series);
				}
			}
			else
			{
				// Envelopes use palette entries 0 and 8 for the bubble and dew curves and entry 1
				// for the critical point, and their toggles reuse these colours.
				LineSeries liquidBranch = new LineSeries
				{
					Title = calculator.FirstCurveTitle,
					StrokeThickness = 2,
					Color = model.DefaultColors[0],
				};
				LineSeries vapourBranch = new LineSeries
				{
					Title = calculator.SecondCurveTitle,
					StrokeThickness = 2,
					Color = model.DefaultColors[8],
				};
				ScatterSeries criticalPoint = new ScatterSeries
				{
					Title = "Critical Point",
					MarkerFill = model.DefaultColors[1]
				};
				foreach (PhaseEnvelopeData data in calculator.BubblePointCurveData.Items)
				{
					liquidBranch.Points.Add(new DataPoint(data.Temperature, data.Pressure));
				}
				foreach (PhaseEnvelopeData data in calculator.DewPointCurveData.Items)
				{
					vapourBranch.Points.Add(new DataPoint(data.Temperature, data.Pressure));
				}
				// The critical point series is always built but is added only for vapour-liquid
				// envelopes.
				criticalPoint.Points.Add(new ScatterPoint(calculator.CriticalTemperature, calculator.CriticalPressure));
				model.Series.Add(liquidBranch);
				model.Series.Add(vapourBranch);
				if (calculator.IsVapourLiquid) { model.Series.Add(criticalPoint); }
			}
			// Toggles are rebuilt before the model is assigned, so hidden series are already
			// invisible when the plot first renders.
			PopulateBoundaryToggles(model);

			// Assigns and updates plot
			plotViewPhaseEnvelope.Model = model;
			if (calculator.IsComposition)
			{
				// Overall composition is not restricted by pressure or temperature plot limits.
				xAxis.Zoom(0.0, 1.0);
			}
			else
			{
				// Non-composition plots zoom x to the extent of the data rather than to the
				// minimum and maximum options.
				xAxis.Zoom(xAxis.DataMinimum, xAxis.DataMaximum);
			}
			UnhideOutputs();
		}

		/// <summary>
		/// Keys (boundary type or series title) of the series the user has hidden. The set persists
		/// across Populate calls, so an axis change or a copy keeps the user's choices; it is
		/// cleared only through resetBoundarySelection.
		/// </summary>
		readonly HashSet<string> hiddenBoundarySeries = new HashSet<string>();
		/// <summary>
		/// Maps each group check box to its members so that UpdateBoundaryGroupToggles can
		/// recompute the group's three-state value.
		/// </summary>
		readonly Dictionary<CheckBox, List<BoundaryPlotItem>> boundaryGroups = new Dictionary<CheckBox, List<BoundaryPlotItem>>();
		/// <summary>
		/// Set when output becomes invalid and consumed by the next PopulateBoundaryToggles, so a
		/// new calculation starts with every series shown.
		/// </summary>
		volatile bool resetBoundarySelection = true;

		/// <summary>
		/// One legend entry: all series sharing a key, the check box that toggles them, and the
		/// group flags used by the group toggles.
		/// </summary>
		sealed class BoundaryPlotItem
		{
			public IGrouping<string, Series> Series = null!;
			public CheckBox Toggle = null!;
			public BoundaryGroup Groups;
		}

		/// <summary>
		/// Flags, because a single boundary type can belong to both the solid and the hydrate
		/// groups.
		/// </summary>
		[Flags]
		enum BoundaryGroup
		{
			Fluid = 1,
			Solid = 2,
			Hydrate = 4
		}

		/// <summary>
		/// Splits the type on hyphens and classifies each phase label. Labels starting with S
		/// (except SCF) or with HS mark Solid, labels starting with H mark Hydrate, and a type with
		/// neither is Fluid. For example, "L-HS1" gives Solid and Hydrate, "SCF-V" gives Fluid, and
		/// a null type gives Fluid.
		/// </summary>
		static BoundaryGroup GetBoundaryGroups(string boundaryType)
		{
			BoundaryGroup groups = 0;
			foreach (string part in (boundaryType ?? string.Empty).Split('-'))
			{
				string phase = part.Trim();
				if (phase != "SCF" && (phase.StartsWith("S", StringComparison.Ordinal) || phase.StartsWith("HS", StringComparison.Ordinal))) groups |= BoundaryGroup.Solid;
				if (phase.StartsWith("H", StringComparison.Ordinal)) groups |= BoundaryGroup.Hydrate;
			}
			return groups == 0 ? BoundaryGroup.Fluid : groups;
		}

		/// <summary>
		/// Groups the model's series by Tag, falling back to Title, so each key gets one check box,
		/// and both the series and the box start in the state recorded in hiddenBoundarySeries.
		/// Boundary maps step the hue by 0.61803398875 per item, modulo 1: item 0 has hue 0, item 1
		/// has 0.618 and item 2 has 0.236. Other envelopes keep their series colours.
		/// </summary>
		void PopulateBoundaryToggles(PlotModel plot)
		{
			if (resetBoundarySelection)
			{
				hiddenBoundarySeries.Clear();
				resetBoundarySelection = false;
			}
			boundaryTogglePanel.Children.Clear();
			boundaryGroups.Clear();
			List<BoundaryPlotItem> items = new List<BoundaryPlotItem>();
			// The brush stored in each check box's Tag fills the colour swatch that this template
			// draws beside the label.
			DataTemplate template = (DataTemplate)FindResource("PhaseEnvelopeSeriesLabel");
			foreach (IGrouping<string, Series> series in plot.Series.GroupBy(s => s.Tag as string ?? s.Title))
			{
				bool initiallyVisible = !hiddenBoundarySeries.Contains(series.Key);
				OxyColor color = calculator.IsBoundaryMap
					? OxyColor.FromHsv((items.Count * 0.61803398875) % 1.0, 0.75, 0.80)
					: series.First() is LineSeries line ? line.Color : ((ScatterSeries)series.First()).MarkerFill;
				// In boundary maps every line that shares a key takes the key's colour, replacing
				// the default palette.
				if (calculator.IsBoundaryMap) foreach (LineSeries boundaryLine in series.Cast<LineSeries>()) boundaryLine.Color = color;
				foreach (Series boundarySeries in series) boundarySeries.IsVisible = initiallyVisible;
				BoundaryPlotItem item = new BoundaryPlotItem
				{
					Series = series,
					Groups = GetBoundaryGroups(series.Key),
					Toggle = new CheckBox
					{
						Content = series.Key,
						ContentTemplate = template,
						Tag = new SolidColorBrush(System.Windows.Media.Color.FromArgb(color.A, color.R, color.G, color.B)),
						IsChecked = initiallyVisible,
						Margin = new Thickness(8, 4, 8, 4),
						VerticalContentAlignment = VerticalAlignment.Center,
						ToolTip = $"Show or hide {series.Key}"
					}
				};
				// Checked and Unchecked both go to one handler, which reads IsChecked to decide
				// the new visibility.
				item.Toggle.Checked += (_, _) => BoundaryToggleChanged(item);
				item.Toggle.Unchecked += (_, _) => BoundaryToggleChanged(item);
				items.Add(item);
			}
			// Group toggles join the panel before the individual items, so they lead the row. The
			// Fluid group is always present and is disabled when empty, while the Solid and
			// Hydrate groups appear only when they have members.
			if (calculator.IsBoundaryMap)
			{
				AddBoundaryGroup("Solid-Forming", BoundaryGroup.Solid, items, false);
				AddBoundaryGroup("Hydrate-Forming", BoundaryGroup.Hydrate, items, false);
				AddBoundaryGroup("Fluid Boundaries", BoundaryGroup.Fluid, items, true);
			}
			foreach (BoundaryPlotItem item in items) boundaryTogglePanel.Children.Add(item.Toggle);
			UpdateBoundaryGroupToggles();
		}

		/// <summary>
		/// Builds a three-state group box over the items whose flags overlap the group. A click
		/// shows all members unless all are already shown, in which case it hides them all: with 2
		/// of 3 shown it shows the third, and with 3 of 3 shown it hides every one.
		/// </summary>
		void AddBoundaryGroup(string title, BoundaryGroup group, List<BoundaryPlotItem> items, bool alwaysShow)
		{
			List<BoundaryPlotItem> members = items.Where(item => (item.Groups & group) != 0).ToList();
			if (!alwaysShow && members.Count == 0) return;
			CheckBox groupToggle = new CheckBox
			{
				Content = title,
				FontWeight = FontWeights.Bold,
				IsThreeState = true,
				VerticalContentAlignment = VerticalAlignment.Center,
				Margin = new Thickness(8, 4, 8, 4),
				IsEnabled = members.Count > 0
			};
			boundaryGroups.Add(groupToggle, members);
			groupToggle.Click += (_, _) =>
			{
				bool show = !members.All(item => item.Toggle.IsChecked == true);
				// Silences BoundaryToggleChanged during the bulk change, so the group states and
				// the plot are refreshed once instead of once per member.
				updatingBoundaryToggles = true;
				foreach (BoundaryPlotItem item in members)
				{
					item.Toggle.IsChecked = show;
					SetBoundaryVisibility(item, show);
				}
				updatingBoundaryToggles = false;
				// Recomputes every group box from member counts, replacing whatever state the
				// click cycled this box to.
				UpdateBoundaryGroupToggles();
				plotViewPhaseEnvelope.InvalidatePlot();
			};
			boundaryTogglePanel.Children.Add(groupToggle);
		}

		/// <summary>
		/// Re-entrancy guard, set only while a group click updates its members.
		/// </summary>
		bool updatingBoundaryToggles = false;

		/// <summary>
		/// Applies one item's new visibility, then recomputes the group states, because a single
		/// change can make a group mixed.
		/// </summary>
		void BoundaryToggleChanged(BoundaryPlotItem item)
		{
			if (updatingBoundaryToggles) return;
			SetBoundaryVisibility(item, item.Toggle.IsChecked == true);
			UpdateBoundaryGroupToggles();
			plotViewPhaseEnvelope.InvalidatePlot();
		}

		/// <summary>
		/// Keeps each series' IsVisible and the remembered hidden-key set in step, so the next
		/// Populate restores the same choice.
		/// </summary>
		void SetBoundaryVisibility(BoundaryPlotItem item, bool show)
		{
			foreach (Series series in item.Series) series.IsVisible = show;
			if (show) hiddenBoundarySeries.Remove(item.Series.Key);
			else hiddenBoundarySeries.Add(item.Series.Key);
		}

		/// <summary>
		/// A group is checked when all members show, unchecked when none do, and null
		/// (indeterminate) when some do; an empty group ends up unchecked.
		/// </summary>
		void UpdateBoundaryGroupToggles()
		{
			foreach (KeyValuePair<CheckBox, List<BoundaryPlotItem>> item in boundaryGroups)
			{
				int visibleCount = item.Value.Count(toggle => toggle.Toggle.IsChecked == true);
				bool mixed = visibleCount > 0 && visibleCount < item.Value.Count;
				item.Key.IsChecked = mixed ? null : visibleCount > 0;
				item.Key.ToolTip = mixed
					? "Some boundaries shown. Click to show all in this group."
					: visibleCount > 0 ? "Click to hide all boundaries in this group." : "Click to show all boundaries in this group.";
			}
		}

		#endregion

		#region Button handling
		/// <summary>
		/// Names of the selected main and data tabs. They must be lookup keys, because SelectTab
		/// and SelectDataTab deselect them by name.
		/// </summary>
		string currentButton;
		string currentDataButton;

		readonly Dictionary<string, TabItem> tabControlLookup = new Dictionary<string, TabItem>();
		readonly Dictionary<string, PhaseEnvelopeTabButton> buttonLookup = new Dictionary<string, PhaseEnvelopeTabButton>();

		readonly Dictionary<string, TabItem> tabControlDataLookup = new Dictionary<string, TabItem>();
		readonly Dictionary<string, PhaseEnvelopeDataTabButton> buttonDataLookup = new Dictionary<string, PhaseEnvelopeDataTabButton>();

		/// <summary>
		/// Selects a main tab by name and moves the button highlight; an unknown name throws and
		/// reselecting the current tab returns early. Calculate shows only on Options and Copy on
		/// the other tabs; the two share one grid cell in the XAML.
		/// </summary>
		public void SelectTab(string newTabName)
		{
			TabItem? newTab = null;
			if (tabControlLookup.ContainsKey(newTabName)) { newTab = tabControlLookup[newTabName]; }
			else { throw new System.Exception("Tab " + newTabName + " not found!"); }
			if (newTab.IsSelected) { return; }
			newTab.IsSelected = true;
			buttonLookup[currentButton].Deselect();
			buttonLookup[newTabName].Select();
			currentButton = newTabName;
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
		/// Same pattern for the data sub-tabs, without touching the bottom buttons.
		/// </summary>
		public void SelectDataTab(string newTabName)
		{
			TabItem? newTab = null;
			if (tabControlDataLookup.ContainsKey(newTabName)) { newTab = tabControlDataLookup[newTabName]; }
			else { throw new System.Exception("Tab " + newTabName + " not found!"); }
			if (newTab.IsSelected) { return; }
			newTab.IsSelected = true;
			buttonDataLookup[currentDataButton].Deselect();
			buttonDataLookup[newTabName].Select();
			currentDataButton = newTabName;
		}

		#endregion

		#region Vapour-liquid equilibrium calculations
		/// <summary>
		/// Runs on the UI thread after the worker ends. Shows any queued messages, refreshes the
		/// calculator's output collections, then either plots and switches to Graph or hides the
		/// outputs. A busy window without a progress log is closed here; one with a log is left for
		/// the finally block to mark complete.
		/// </summary>
		void PlotPhaseEnvelope()
		{
			optionsPanel.IsEnabled = true;
			ShowCalculationMessages();
			calculator.UpdateOutputData();
			if (calculator.OutputValid)
			{
				Populate();
				SelectTab("Graph");
			}
			else
			{
				HideOutputs();
			}
			if (busyWindow is not null && busyWindow.IsLoaded && !busyWindow.HasProgressLog) { busyWindow.Close(); }
		}

		/// <summary>
		/// Joins messages with blank lines and merges duplicates by text, using the diagnostic body
		/// for DllWarning. Three copies of one warning become a single entry ending " (reported 3
		/// times)".
		/// </summary>
		static string FormatCalculationMessages(IEnumerable<Message.Message> messages)
		{
			return string.Join(Environment.NewLine + Environment.NewLine, messages
				.GroupBy(message => message is DllWarning warning ? warning.DiagnosticBody : message.Body)
				.Select(group => group.Key + (group.Count() > 1 ? $" (reported {group.Count()} times)" : "")));
		}

		/// <summary>
		/// Copies and then clears the queue so that each message is shown once, and an empty queue
		/// shows nothing. The icon is Error if any message is Stop, otherwise Warning if any is a
		/// warning, otherwise Information.
		/// </summary>
		void ShowCalculationMessages()
		{
			if (controller.Messages.Count == 0) return;
			Message.Message[] messages = controller.Messages.ToArray();
			controller.Messages.Clear();
			MessageBoxImage image = messages.Any(message => message.Type == MessageType.Stop)
				? MessageBoxImage.Error
				: messages.Any(message => message.Type == MessageType.Warning)
					? MessageBoxImage.Warning
					: MessageBoxImage.Information;
			MessageBox.Show(this, FormatCalculationMessages(messages), "ThermoFAST: Phase Envelope", MessageBoxButton.OK, image);
		}

		/// <summary>
		/// Hides the plot, legend and grids, disables Copy and returns to Options, so stale results
		/// are not left showing after an invalidating edit or a failed run.
		/// </summary>
		public void HideOutputs()
		{
			plotViewPhaseEnvelope.Visibility = Visibility.Hidden;
			boundaryLegend.Visibility = Visibility.Collapsed;
			dataGridCriticalPoint.Visibility = Visibility.Hidden;
			dataGridBubblePointCurve.Visibility = Visibility.Hidden;
			dataGridDewPointCurve.Visibility = Visibility.Hidden;
			dataGridBoundaries.Visibility = Visibility.Hidden;
			buttonCopy.IsEnabled = false;
			SelectTab("Options");
		}

		/// <summary>
		/// Hides the critical point grid except for vapour-liquid envelopes, matching Populate,
		/// which plots that point only in that case. Leaves the selected tab unchanged.
		/// </summary>
		public void UnhideOutputs()
		{
			plotViewPhaseEnvelope.Visibility = Visibility.Visible;
			boundaryLegend.Visibility = Visibility.Visible;
			dataGridCriticalPoint.Visibility = calculator.IsVapourLiquid ? Visibility.Visible : Visibility.Hidden;
			dataGridBubblePointCurve.Visibility = Visibility.Visible;
			dataGridDewPointCurve.Visibility = Visibility.Visible;
			dataGridBoundaries.Visibility = Visibility.Visible;
			buttonCopy.IsEnabled = true;
		}
		#endregion

		#region Requested additions
		/// <summary>
		/// Sets the info button's title and text from the current envelope type on each click, so
		/// the message follows the combo box.
		/// </summary>
		void InfoButtonEnvelopeType_Click(object sender, RoutedEventArgs e)
		{
			if (calculator.IsComposition)
			{
				infoButtonEnvelopeType.MessageTitle = calculator.IsTComposition ? "T-composition" : "P-composition";
				infoButtonEnvelopeType.MessageBody = "Binary mixtures only. Maps multiphase equilibrium boundaries against overall mole fraction of the selected mixture component, from 0 to 1, at fixed " + (calculator.IsTComposition ? "pressure." : "temperature.") +
					" Includes enabled fluids, pure solids and hydrates. Overall composition differs from the composition of each coexisting phase. Labels identify states on either side of a boundary. Three-phase coexistence can occur on an invariant line. Very narrow regions may be missed, and fluid classification changes may not be phase coexistence boundaries. Increase Sampling Points per Axis to search for smaller regions; Maximum Points per Boundary only limits stored curve points.";
			}
			else if (calculator.IsFullMultiphase)
			{
				infoButtonEnvelopeType.MessageTitle = "Full Multiphase Boundaries";
				infoButtonEnvelopeType.MessageBody = "Uses multiphase flash calculations to fully characterise the phase boundaries in the " +
					"pressure-temperature plane. Includes the fluid, solid and hydrate phases enabled by the selected models and Can Form Solid flags. " +
					"Very narrow phase regions may be missed at the sampling resolution. Curve labels identify the equilibrium states on either side of each boundary. " +
					"The map includes single-fluid phase classification changes, which may not represent phase coexistence boundaries.\r\n\r\n" +
					"Curves refine automatically where they bend, and local searches look for adjoining boundaries. Sampling Points per Axis sets the initial search grid; " +
					"increase it to search for smaller isolated phase regions. Maximum Points per Boundary limits the number of stored points in each curve. Increasing that limit alone does not improve sampling resolution. " +
					"More sampling points take longer to calculate.";
			}
			else if (calculator.IsSolidFluid)
			{
				infoButtonEnvelopeType.MessageTitle = "Solid-Fluid Equilibrium (SFE)";
				infoButtonEnvelopeType.MessageBody = "Shows the highest-temperature solid formation boundary, assuming a single fluid phase (either liquid or vapour). " +
					"May be inaccurate when multiple fluid phases are present.";
			}
			else
			{
				infoButtonEnvelopeType.MessageTitle = "Vapour-Liquid Equilibrium (VLE)";
				infoButtonEnvelopeType.MessageBody = "Assumes a single liquid phase and a single vapour phase. " +
					"Ignores solids, hydrates, and multiple liquid phases.";
			}
		}

		/// <summary>
		/// The mole fraction column shows only for composition maps, and both solid columns only
		/// for solid-fluid envelopes.
		/// </summary>
		void UpdateSolidColumns()
		{
			compositionColumn.Visibility = calculator.IsComposition ? Visibility.Visible : Visibility.Collapsed;
			meltingSolidColumn.Visibility = calculator.IsSolidFluid ? Visibility.Visible : Visibility.Collapsed;
			sublimationSolidColumn.Visibility = meltingSolidColumn.Visibility;
		}

		/// <summary>
		/// Handles envelope type changes and every option keystroke, and ignores events raised
		/// before the lookups are filled. Output is invalidated only when a text box's binding is
		/// dirty, meaning its typed text has not yet reached the calculator; combo changes hide
		/// outputs only if the calculator has already marked them invalid.
		/// </summary>
		void EnvelopeOptions_Changed(object sender, RoutedEventArgs e)
		{
			if (!IsInitialized || buttonLookup.Count == 0) { return; }
			if (sender is TextBox textBox && textBox.GetBindingExpression(TextBox.TextProperty) is { IsDirty: true })
				calculator.OutputValid = false;
			UpdateSolidColumns();
			if (!calculator.OutputValid) { HideOutputs(); }
			if (calculator.IsSolidFluid && currentDataButton == "Critical Point") { SelectDataTab("Bubble Point Curve"); }
		}

		/// <summary>
		/// Switching between linear and logarithmic only rebuilds the plot from the existing
		/// results; nothing is recalculated.
		/// </summary>
		void PressureAxis_Changed(object sender, SelectionChangedEventArgs e)
		{
			if (calculator.OutputValid) { Populate(); }
		}

		void Calculator_PropertyChanged(object? sender, PropertyChangedEventArgs e)
		{
			// Restore the default boundaries after invalidation rather than retaining hidden states.
			if (e.PropertyName == nameof(Calculator.OutputValid) && !calculator.OutputValid) resetBoundarySelection = true;
			// The component combo box is re-read from its source, deferred to DataBind priority,
			// whenever the mixture's binary status changes.
			if (e.PropertyName == nameof(Calculator.IsBinaryMixture))
			{
				Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.DataBind, new Action(() =>
				{
					comboBoxCompositionComponent.GetBindingExpression(Selector.SelectedIndexProperty)?.UpdateTarget();
				}));
			}
			// A component change replots valid composition results because the x axis title names
			// the component.
			if (e.PropertyName == nameof(Calculator.CompositionComponentIndex) && calculator.IsComposition && calculator.OutputValid) { Populate(); }
		}

		void BusyWindow_Closed(object? sender, EventArgs e)
		{
			// Closing a child window may otherwise leave this top-level window unfocused.
			Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ContextIdle, new Action(() =>
			{
				if (IsVisible && !calculationRunning && busyWindow?.IsLoaded != true)
				{
					Activate();
					Focus();
				}
			}));
		}
		#endregion

		#region Click event handling
		/// <summary>
		/// Runs one calculation at a time; a click during a run only focuses the busy window. The
		/// calculator runs on a thread-pool task so the UI stays responsive, and only boundary maps
		/// get a cancel hook and progress reporting. Any exception from the run or from plotting
		/// invalidates and hides the output and reports a DLL error.
		/// </summary>
		async void ButtonCalculate_Click(object sender, RoutedEventArgs e)
		{
			if (calculationRunning)
			{
				busyWindow?.Focus();
				return;
			}
			if (calculator.IsBoundaryMap)
			{
				// Invalid point counts abort before any run state is set, so no cleanup is needed.
				if (!CurveInput.CommitPointCount(textBoxMaximumPoints, 1, "Maximum points per boundary", 2000) ||
					!CurveInput.CommitPointCount(textBoxSamplingPoints, 2, "Sampling points per axis", 129))
				{
					calculator.OutputValid = false;
					HideOutputs();
					return;
				}
			}
			// A progress window left over from an earlier run is closed before a new one opens.
			if (busyWindow is not null && busyWindow.IsLoaded) { busyWindow.Close(); }
			cancellation = new CancellationTokenSource();
			calculationRunning = true;
			buttonCalculate.IsEnabled = false;
			try
			{
				// Commit pending binding text before the calculator uses it.
				foreach (var binding in new[] { textBoxMinimumPressure, textBoxMaximumPressure,
					textBoxMinimumTemperature, textBoxMaximumTemperature, textBoxFixedPressure,
					textBoxFixedTemperature, textBoxMaximumPoints, textBoxSamplingPoints })
				{
					// TextBox bindings normally push text only on focus loss, so text typed just
					// before clicking is committed here.
					if (binding.GetBindingExpression(TextBox.TextProperty) is { IsDirty: true } expression)
						expression.UpdateSource();
				}
				// Owner keeps the busy window above this one, and its Closed handler hands focus
				// back here.
				busyWindow = new BusyWindow { Owner = this };
				busyWindow.Closed += BusyWindow_Closed;
				if (calculator.IsBoundaryMap)
				{
					// Cancelling only signals the token passed to the worker; the run stops when
					// the calculator observes it.
					busyWindow.EnableProgress(() => cancellation.Cancel(),
						"Phase Envelope Progress", "Cancelling after the current flash…");
				}
				busyWindow.Show();
				optionsPanel.IsEnabled = false;
				// The await resumes on the UI thread through the WPF synchronization context, so
				// PlotPhaseEnvelope can touch controls.
				await Task.Run(() => calculator.Run(cancellation.Token,
					calculator.IsBoundaryMap ? busyWindow.ReportProgress : null));
				PlotPhaseEnvelope();
			}
			catch (Exception)
			{
				calculator.OutputValid = false;
				HideOutputs();
				// The generic DllError goes through the same queue and display path as the
				// calculation's own messages.
				controller.Messages.Enqueue(new Message.DllError());
				ShowCalculationMessages();
			}
			finally
			{
				// Progress windows keep their log and show how the calculation ended.
				if (busyWindow != null && busyWindow.IsLoaded && busyWindow.HasProgressLog)
					busyWindow.Complete(calculator.WasCancelled ? "Calculation cancelled" :
						calculator.OutputValid ? "Calculation finished" :
						"Calculation finished without results");
				// Cleanup runs after success, failure and cancellation alike, re-enabling input
				// for the next run.
				calculationRunning = false;
				buttonCalculate.IsEnabled = true;
				optionsPanel.IsEnabled = true;
				cancellation.Dispose();
				cancellation = null;
			}
		}

		protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
		{
			// Closing while a calculation is running would orphan the worker on the
			// retained calculator, which a subsequent Calculate would then contend.
			if (calculationRunning)
			{
				// The close is refused and cancellation is requested, so the user must close again
				// once the run has ended.
				busyWindow?.RequestCancellation();
				e.Cancel = true;
			}
			base.OnClosing(e);
		}

		/// <summary>
		/// Copies what the visible tab shows: a PNG of the plot model on Graph, or on Data the
		/// boundary table for boundary maps and the selected sub-table otherwise. Empty data
		/// reports NoDataToCopy instead, and the Options tab copies nothing.
		/// </summary>
		void ButtonCopy_Click(object sender, RoutedEventArgs e)
		{
			var PhaseEnvelopeCalculator = controller.PhaseEnvelopeCalculator;
			if (tabGraph.IsSelected)
			{
				if (plotViewPhaseEnvelope.Model is not null)
				{
					var pngExporter = new PngExporter();
					// The exporter renders the model itself, so series hidden by the toggles stay
					// hidden in the copied image.
					var bitmap = pngExporter.ExportToBitmap(plotViewPhaseEnvelope.Model);
					Clipboard.SetImage(bitmap);
					Misc.ProcessMessage(new Message.CopiedToClipboard());
				}
				else
				{
					Misc.ProcessMessage(new Message.NoDataToCopy());
				}
			}
			else if (tabData.IsSelected)
			{
				// Boundary maps show only the boundary grid on the Data tab, so the sub-tab
				// selection is ignored for them.
				if (PhaseEnvelopeCalculator.IsBoundaryMap)
				{
					if (PhaseEnvelopeCalculator.BoundaryPoints.Count > 0)
					{
						Clipboard.SetText(PhaseEnvelopeCalculator.BoundaryDataToString());
						Misc.ProcessMessage(new Message.CopiedToClipboard());
					}
					else
					{
						Misc.ProcessMessage(new Message.NoDataToCopy());
					}
				}
				else if (tabCriticalPoint.IsSelected)
				{
					if (PhaseEnvelopeCalculator.CriticalPointData.Items.Count > 0)
					{
						Clipboard.SetText(PhaseEnvelopeCalculator.CriticalPointData.ToString()!);
						Misc.ProcessMessage(new Message.CopiedToClipboard());
					}
					else
					{
						Misc.ProcessMessage(new Message.NoDataToCopy());
					}
				}
				else if (tabBubblePointCurve.IsSelected)
				{
					if (PhaseEnvelopeCalculator.BubblePointCurveData.Items.Count > 0)
					{
						Clipboard.SetText(PhaseEnvelopeCalculator.BubblePointCurveData.ToString()!);
						Misc.ProcessMessage(new Message.CopiedToClipboard());
					}
					else
					{
						Misc.ProcessMessage(new Message.NoDataToCopy());
					}
				}
				else if (tabDewPointCurve.IsSelected)
				{
					if (PhaseEnvelopeCalculator.DewPointCurveData.Items.Count > 0)
					{
						Clipboard.SetText(PhaseEnvelopeCalculator.DewPointCurveData.ToString()!);
						Misc.ProcessMessage(new Message.CopiedToClipboard());
					}
					else
					{
						Misc.ProcessMessage(new Message.NoDataToCopy());
					}
				}
			}
			Populate();
		}

		void ButtonClose_Click(object sender, RoutedEventArgs e)
		{
			Close();
		}

		void Window_Closed(object sender, EventArgs e)
		{
			// Unsubscribes from the long-lived calculator so that it does not keep this closed
			// window alive, then returns focus to the main window.
			calculator.PropertyChanged -= Calculator_PropertyChanged;
			Application.Current.MainWindow?.Focus();
		}
		#endregion
	}
}
