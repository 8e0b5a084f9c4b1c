/*
 * Fits one binary interaction parameter for a pair of fluids by scoring a grid of candidate values
 * against measured solid–fluid or vapour–liquid equilibrium rows. For every candidate and every
 * weighted row, the calculator loads a two-component feed into the native library. The load order
 * is reset, components in built-in, pseudocomponent and custom order, weights, models, property
 * overrides, then the parameter itself. The library is then asked for a solid transition
 * temperature, a solubility or flash compositions, and each deviation is folded into a weighted
 * objective. The grid search keeps the lowest strict interior minimum and reports one grid step as
 * its uncertainty. A catalogue loaded at construction supplies solubility rows that can be copied
 * into the SFE table.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text;
using ThermoFAST.ComponentAttributes;
using ThermoFAST.Dll;
using ThermoFAST.Enum;
using ThermoFAST.ExperimentalData;
using ThermoFAST.Message;
using ThermoFAST.Mixture;
using ThermoFAST.ModelSources;
using ThermoFAST.Physical;
using ThermoFAST.PureFluid;
using Component = ThermoFAST.PureFluid.Component;

namespace ThermoFAST.Tuning
{
    /// <summary>
    /// Property setters raise change notifications for the property itself and for every computed
    /// property that depends on it, so bound views refresh derived values when the fluid pair or
    /// data type changes.
    /// </summary>
    public class Calculator : INotifyPropertyChanged
    {
        /// <summary>
        /// Worker of the grid search in progress. It is null when no search is running or when the
        /// run was started without a BackgroundWorker. CheckGridCancellation reads it, and
        /// RunGridSearch sets and clears it.
        /// </summary>
        private BackgroundWorker gridWorker;

        /// <summary>
        /// Returns true and sets args.Cancel only when the worker exists and has a pending
        /// cancellation. A null worker or no pending request returns false and leaves args
        /// untouched.
        /// </summary>
        internal static bool CheckCancellation(
            BackgroundWorker worker,
            DoWorkEventArgs args)
        {
            if (
                worker?.CancellationPending
                != true
            )
                return false;
            if (args != null)
                args.Cancel = true;
            return true;
        }

        /// <summary>
        /// Throws to unwind from deep inside an objective evaluation. RunGridSearch catches the
        /// exception only while cancellation is pending. With no active worker this never throws.
        /// </summary>
        private void CheckGridCancellation()
        {
            if (gridWorker?.CancellationPending == true)
                throw new OperationCanceledException();
        }

        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Owning calculator that supplies the user mixture, units, models and message queue; every
        /// feed setup and user message goes through it.
        /// </summary>
        private readonly TFCalculator calculator;

        private DataType _dataType;
        private double _tolerance;
        private int _maxIterations;

        private ObjectiveFunctionType _objectiveFunction;

        private TuningVariable _sfeTuningVariable;
        private TuningVariable _vleTuningVariable;

        private TuningAlgorithm _tuningAlgorithm;

        /// <summary>
        /// Grid bounds are inclusive: the search evaluates GridSearchBipCount evenly spaced values
        /// from the minimum to the maximum.
        /// </summary>
        private double _gridSearchBipMin;
        private double _gridSearchBipMax;
        private int _gridSearchBipCount;

        /// <summary>
        /// Results of the latest grid search. NaN means no interior minimum was found, or nothing
        /// has run since Clear or construction.
        /// </summary>
        private double _optimalBip;
        private double _optimalBipUncertainty;

        private double _objectiveFunctionMinimum;
        /// <summary>
        /// Minimum from the run before the latest one, kept so ObjectiveFunctionMinimumChange can
        /// show how a new run moved the minimum.
        /// </summary>
        private double _objectiveFunctionPreviousMinimum;

        public BipErrorTable GridSearchBipErrorTable { get; }

        private Component _component1;
        private Component _component2;

        private readonly Dictionary<string, string> dataSourceReferences;
        /// <summary>
        /// Catalogue solubility rows keyed by the (comp1, comp2) names as stored. A pair may appear
        /// under either order, so every lookup tries both orders.
        /// </summary>
        private readonly Dictionary<(string, string), List<TuningData>> solubilityData;

        public Component Component1
        {
            get => _component1;
            // Changing either fluid changes which stored parameter CurrentSfeBip, CurrentVleBip
            // and CurrentBip read, so those are notified as well.
            set
            {
                _component1 = value;
                OnPropertyChanged("Component1");
                OnPropertyChanged("CurrentSfeBip");
                OnPropertyChanged("CurrentVleBip");
                OnPropertyChanged("CurrentBip");
            }
        }

        public Component Component2
        {
            get => _component2;
            set
            {
                _component2 = value;
                OnPropertyChanged("Component2");
                OnPropertyChanged("CurrentSfeBip");
                OnPropertyChanged("CurrentVleBip");
                OnPropertyChanged("CurrentBip");
            }
        }

        private double _cubicBIPEstimate;

        private bool _vleShowBothComponents;

        public bool VleShowBothComponents
        {
            get => _vleShowBothComponents;
            set
            {
                _vleShowBothComponents = value;
                OnPropertyChanged("VleShowBothComponents");
            }
        }

        public DataType DataType
        {
            get => _dataType;
            // Switching the data type changes whether CurrentBip returns the SFE or the VLE stored
            // parameter, hence the extra notification.
            set
            {
                _dataType = value;
                OnPropertyChanged("DataType");
                OnPropertyChanged("CurrentBip");
            }
        }

        public double Tolerance
        {
            get => _tolerance;
            set
            {
                _tolerance = value;
                OnPropertyChanged("Tolerance");
            }
        }

        public int MaxIterations
        {
            get => _maxIterations;
            set
            {
                _maxIterations = value;
                OnPropertyChanged("MaxIterations");
            }
        }

        public double CubicBIPEstimate
        {
            get => _cubicBIPEstimate;
            set
            {
                _cubicBIPEstimate = value;
                OnPropertyChanged("CubicBIPEstimate");
            }
        }

        public ObjectiveFunctionType ObjectiveFunctionType
        {
            get => _objectiveFunction;
            set
            {
                _objectiveFunction = value;
                OnPropertyChanged("ObjectiveFunctionType");
            }
        }

        public TuningVariable SfeTuningVariable
        {
            get => _sfeTuningVariable;
            set
            {
                _sfeTuningVariable = value;
                OnPropertyChanged("SfeTuningVariable");
            }
        }

        public TuningVariable VleTuningVariable
        {
            get => _vleTuningVariable;
            set
            {
                _vleTuningVariable = value;
                OnPropertyChanged("VleTuningVariable");
            }
        }

        /// <summary>
        /// Returns the tuning variable for the active data type. The SFE and VLE selections are
        /// stored separately, so switching the data type does not lose either one.
        /// </summary>
        public TuningVariable TuningVariable
        {
            get
            {
                if (DataType == DataType.SolidFluidEquilibrium)
                    return SfeTuningVariable;
                else
                    return VleTuningVariable;
            }
        }

        public TuningAlgorithm TuningAlgorithm
        {
            get => _tuningAlgorithm;
            set
            {
                _tuningAlgorithm = value;
                OnPropertyChanged("TuningAlgorithm");
            }
        }

        public double GridSearchBipMin
        {
            get => _gridSearchBipMin;
            set
            {
                _gridSearchBipMin = value;
                OnPropertyChanged("GridSearchBipMin");
            }
        }

        public double GridSearchBipMax
        {
            get => _gridSearchBipMax;
            set
            {
                _gridSearchBipMax = value;
                OnPropertyChanged("GridSearchBipMax");
            }
        }

        public int GridSearchBipCount
        {
            get => _gridSearchBipCount;
            set
            {
                _gridSearchBipCount = value;
                OnPropertyChanged("GridSearchBipCount");
            }
        }

        public double OptimalBip
        {
            get => _optimalBip;

            // Only Clear and the grid search write results. Each setter also raises
            // OptimalBipWithUncertainty, because that text is derived from both values.
            private set
            {
                _optimalBip = value;
                OnPropertyChanged("OptimalBip");
                OnPropertyChanged("OptimalBipWithUncertainty");
            }
        }

        public double OptimalBipUncertainty
        {
            get => _optimalBipUncertainty;

            private set
            {
                _optimalBipUncertainty = value;
                OnPropertyChanged("OptimalBipUncertainty");
                OnPropertyChanged("OptimalBipWithUncertainty");
            }
        }

        public double ObjectiveFunctionMinimum
        {
            get => _objectiveFunctionMinimum;

            private set
            {
                _objectiveFunctionMinimum = value;
                OnPropertyChanged("ObjectiveFunctionMinimum");
                OnPropertyChanged("ObjectiveFunctionMinimumChange");
            }
        }

        public double ObjectiveFunctionPreviousMinimum
        {
            get => _objectiveFunctionPreviousMinimum;

            private set
            {
                _objectiveFunctionPreviousMinimum = value;
                OnPropertyChanged("ObjectiveFunctionPreviousMinimum");
                OnPropertyChanged("ObjectiveFunctionMinimumChange");
            }
        }

        /// <summary>
        /// Chooses which stored parameter slot the feed writes kij into: the SFE slot for
        /// solid–fluid data, the VLE slot for everything else.
        /// </summary>
        public BipType BipType
        {
            get
            {
                if (DataType == DataType.SolidFluidEquilibrium)
                {
                    return BipType.CubicSfe;
                }
                else
                {
                    return BipType.CubicVle;
                }
            }
        }

        /// <summary>
        /// Latest minimum minus the previous one; a negative value means the newest run found a
        /// lower objective. It is NaN whenever either value is NaN, as after the first run, when
        /// the previous minimum is still NaN.
        /// </summary>
        public double ObjectiveFunctionMinimumChange
        {
            get => ObjectiveFunctionMinimum - ObjectiveFunctionPreviousMinimum;
        }

        /// <summary>
        /// Step between candidates. The defaults -1, 1 and 21 give (1 - -1) / 20 = 0.1. With a
        /// count of 1 the divisor is zero, and double arithmetic yields infinity or NaN instead of
        /// throwing.
        /// </summary>
        public double GridSearchBipSpacing
        {
            get => (GridSearchBipMax - GridSearchBipMin) / (GridSearchBipCount - 1);
        }

        public string OptimalBipWithUncertainty
        {
            // A NaN OptimalBip shows the not-found text. Otherwise the value and the grid spacing
            // are joined with ±.
            get => double.IsNaN(OptimalBip) ? "(not found)" :
                Validation.FormatDouble(OptimalBip, "-") + " ± " +
                Validation.FormatDouble(OptimalBipUncertainty, "-");
        }

        public string ObjectiveFunctionEquationDescription
        {
            get
            {
                // Builds help text for the chosen objective. The variable lines added depend on
                // the data type and tuning variable. A combined liquid-and-vapour variable adds
                // both the x and y lines for its component.
                string output = "The objective function evaluates the " + ObjectiveFunctionType.Name.ToLower() +
                    " (" + ObjectiveFunctionType.Acronym + ") over the N data points provided in Step 2.";

                output += "\n\n    wi = weighting applied to measurement i";

                if (DataType == DataType.SolidFluidEquilibrium)
                {
                    if (SfeTuningVariable == TuningVariable.SolidFormationTemperature)
                        output += "\n\n    Ti = solid formation temperature of measurement i";
                    else if (SfeTuningVariable == TuningVariable.Solubility)
                        output += "\n\n    x2i = fluid fraction of component 2 in measurement i";
                }
                else
                {
                    if (VleTuningVariable == TuningVariable.LiquidFractionComponent1 ||
                        VleTuningVariable == TuningVariable.LiquidAndVapourFractionsComponent1)
                        output += "\n\n    x1i = liquid phase fraction of component 1 in measurement i";

                    if (VleTuningVariable == TuningVariable.VapourFractionComponent1 ||
                        VleTuningVariable == TuningVariable.LiquidAndVapourFractionsComponent1)
                        output += "\n\n    y1i = vapour phase fraction of component 1 in measurement i";

                    if (VleTuningVariable == TuningVariable.LiquidFractionComponent2 ||
                        VleTuningVariable == TuningVariable.LiquidAndVapourFractionsComponent2)
                        output += "\n\n    x2i = liquid phase fraction of component 2 in measurement i";

                    if (VleTuningVariable == TuningVariable.VapourFractionComponent2 ||
                        VleTuningVariable == TuningVariable.LiquidAndVapourFractionsComponent2)
                        output += "\n\n    y2i = vapour phase fraction of component 2 in measurement i";
                }

                output += "\n\nThe subscript i denotes measurement i, while the hat (^) denotes calculated values.";

                return output;
            }
        }

        /// <summary>
        /// Reads the constant term C0 of the parameter stored in the user mixture for the selected
        /// pair; a pair with no stored entry gives NaN.
        /// </summary>
        public double CurrentSfeBip => calculator.UserMixture.CubicBipSfe.Get(Component1, Component2)?.C0 ?? double.NaN;
        public double CurrentVleBip => calculator.UserMixture.CubicBipVle.Get(Component1, Component2)?.C0 ?? double.NaN;

        public double CurrentBip
        {
            get
            {
                if (DataType == DataType.SolidFluidEquilibrium)
                    return CurrentSfeBip;
                else
                    return CurrentVleBip;
            }
        }

        /// <summary>
        /// Built-in fluids that have catalogue solubility rows with at least one other built-in
        /// fluid. Each candidate rescans the whole built-in list through SfeLiteratureSolutes.
        /// </summary>
        public List<BuiltinComponent> SfeLiteratureSolvents =>
            BuiltinComponent.Items.Where(component => SfeLiteratureSolutes(component).Count > 0).ToList();

        public (int pairCount, int measurementCount) SfeLiteratureCounts()
        {
            // Only pairs of two different built-in names count. Rows that pair a fluid with
            // itself, or name a fluid absent from the built-in list, are ignored.
            var builtins = new HashSet<string>(BuiltinComponent.Items.Select(component => component.Name));
            var pairs = solubilityData.Where(pair => pair.Key.Item1 != pair.Key.Item2 &&
                    builtins.Contains(pair.Key.Item1) && builtins.Contains(pair.Key.Item2))
                .ToArray();

            // The pair count is the number of distinct (name, name, source) triples, with the two
            // names put in ordinal order, so a pair stored in both orders from one source counts
            // once. Example: (A,B) with 3 rows from S and (B,A) with 2 rows from S give pairCount
            // 1 and measurementCount 5.
            return (pairs.SelectMany(pair => pair.Value
                        .Select(row => string.CompareOrdinal(pair.Key.Item1, pair.Key.Item2) < 0
                            ? (pair.Key.Item1, pair.Key.Item2, row.DataSource)
                            : (pair.Key.Item2, pair.Key.Item1, row.DataSource)))
                    .Distinct().Count(),
                pairs.Sum(pair => pair.Value.Count));
        }

        public List<BuiltinComponent> SfeLiteratureSolutes(BuiltinComponent solvent)
        {
            // A null solvent yields an empty list. Otherwise a solute qualifies when either key
            // order holds a non-empty row list.
            return BuiltinComponent.Items.Where(solute => solvent != null && solute != solvent &&
                    ((solubilityData.TryGetValue((solvent.Name, solute.Name), out var forward) &&
                    forward.Count > 0) || (solubilityData.TryGetValue((solute.Name, solvent.Name), out var reverse) &&
                    reverse.Count > 0))).ToList();
        }

        public bool SfeLiteratureDataAvailable
        {
            get
            {
                // Reading this property enqueues a user message every time it returns false, so
                // repeated failed reads add repeated messages.
                if (!(Component1 is BuiltinComponent) || !(Component2 is BuiltinComponent))
                {
                    calculator.Messages.Enqueue(new LiteratureDataOnlyForBuiltinComponents());
                    return false;
                }

                // Data in either key order is enough, as long as that order holds at least one
                // row; only when both are missing or empty is the property false.
                if (!solubilityData.TryGetValue((Component1.Name, Component2.Name), out var forwardRows) ||
                    forwardRows.Count == 0)
                {
                    if (!solubilityData.TryGetValue((Component2.Name, Component1.Name), out var reverseRows) ||
                        reverseRows.Count == 0)
                    {
                        calculator.Messages.Enqueue(new SfeLiteratureDataNotAvailable());
                        return false;
                    }
                }

                return true;
            }
        }

        public SfeDataTable SfeDataTable { get; }
        public VleDataTable VleDataTable { get; }

        public Calculator(TFCalculator calculator)
        {
            this.calculator = calculator;

            // Defaults are assigned to backing fields, so no notifications fire for them. The
            // component selections below go through the setters instead.
            _dataType = DataType.SolidFluidEquilibrium;
            _tolerance = 0.000001;
            _maxIterations = 10;

            _objectiveFunction = ObjectiveFunctionType.SumOfSquaredDeviations;

            _sfeTuningVariable = TuningVariable.SolidFormationTemperature;
            _vleTuningVariable = TuningVariable.LiquidFractionComponent1;

            _tuningAlgorithm = TuningAlgorithm.GridSearch;

            // The default grid spans -1 to 1 in 21 points, a spacing of 0.1.
            _gridSearchBipMin = -1;
            _gridSearchBipMax = 1;
            _gridSearchBipCount = 21;

            _optimalBip = double.NaN;
            _optimalBipUncertainty = double.NaN;

            _objectiveFunctionMinimum = double.NaN;
            _objectiveFunctionPreviousMinimum = double.NaN;

            GridSearchBipErrorTable = new BipErrorTable();

            // The first two built-in fluids form the initial pair, so the built-in list must hold
            // at least two items.
            Component1 = BuiltinComponent.Items[0];
            Component2 = BuiltinComponent.Items[1];

            SfeDataTable = new SfeDataTable(calculator);
            VleDataTable = new VleDataTable(calculator);

            // References must load before the solubility rows. GetSolubilityData calls
            // DataSourceReference, which reads this dictionary.
            dataSourceReferences = GetDataSourceReferences();
            solubilityData = GetSolubilityData();
        }

        public void Clear()
        {
            // Resets the results and both minima. After Clear, the next run's
            // ObjectiveFunctionMinimumChange is therefore NaN.
            GridSearchBipErrorTable.Clear();

            OptimalBip = double.NaN;
            OptimalBipUncertainty = double.NaN;

            ObjectiveFunctionMinimum = double.NaN;
            ObjectiveFunctionPreviousMinimum = double.NaN;
        }

        public void UpdateUnits(UnitSet unitSet)
        {
            SfeDataTable.UpdateUnits(unitSet);
            VleDataTable.UpdateUnits(unitSet);
        }

        /// <summary>
        /// Molar masses of the two fluids selected for tuning, in selector order, with custom overrides applied.
        /// </summary>
        internal double[] GetSelectedMolarMasses() => new[] { Component1, Component2 }
            .Select(component => component == null ? double.NaN :
                calculator.UserMixture.GetComponent(component)?.MolarMass ?? component.MolarMass).ToArray();

        /// <summary>
        /// Maps the two selected fluids to zero-based positions in the library feed. The feed holds
        /// built-ins first, then pseudocomponents, then custom fluids, the same order
        /// TryLoadDllUserFeed loads them. Equal ranks keep selector order. Example: a custom
        /// Component1 (rank 2) and a built-in Component2 (rank 0) give (1, 0).
        /// </summary>
        private (int Component1Index, int Component2Index) GetDllUserPositions()
        {
            int GetRank(Component component) => component is BuiltinComponent ? 0 :
                component is Pseudocomponent ? 1 : 2;
            int rank1 = GetRank(Component1), rank2 = GetRank(Component2);
            return rank1 <= rank2 ? (0, 1) : (1, 0);
        }

        /// <summary>
        /// Discards the success flag, so failures surface only through the message queue.
        /// </summary>
        public void SetDllUserFeed(double kij, double x1, double x2, bool solidsAllowed)
        {
            _ = TrySetDllUserFeed(kij, x1, x2, solidsAllowed);
        }

        public bool TrySetDllUserFeed(double kij, double x1, double x2, bool solidsAllowed)
        {
            // Holds one DllOperation scope for the whole reset-and-load sequence.
            using var _operation = DllOperation.Enter();
            return TrySetDllUserFeedCore(kij, x1, x2, solidsAllowed);
        }

        private bool TrySetDllUserFeedCore(double kij, double x1, double x2, bool solidsAllowed)
        {
            bool feedReset = false;
            bool feedComplete = false;
            try
            {
                // Each feed starts from a reset user feed. A failed reset returns here without the
                // cleanup below, because nothing was loaded.
                feedReset = Wrapper.ResetUserFeed(calculator.Messages);
                if (!feedReset)
                    return false;

                feedComplete = TryLoadDllUserFeed(kij, x1, x2, solidsAllowed);
                return feedComplete;
            }
            catch (Exception exception)
            {
                calculator.Messages.Enqueue(new LibraryError("Unable to load tuning feed: " + exception.Message));
                return false;
            }
            finally
            {
                // If the reset succeeded but loading then failed or threw, the feed is reset again
                // so no partly loaded feed remains. Errors from that second reset are only queued
                // as messages.
                if (feedReset && !feedComplete)
                {
                    try { Wrapper.ResetUserFeed(calculator.Messages); }
                    catch (Exception exception) { calculator.Messages.Enqueue(new LibraryError("Unable to clear failed tuning feed: " + exception.Message)); }
                }
            }
        }

        /// <summary>
        /// A library status of zero means success. Any other value is queued as a DllError and
        /// reported as failure.
        /// </summary>
        private bool CheckDllFeedSetupStatus(int error)
        {
            if (error == 0)
                return true;

            calculator.Messages.Enqueue(new DllError(error));
            return false;
        }

        /// <summary>
        /// Pushes each custom fluid's optional properties, skipping those that are NaN. The
        /// position passed to the library is one-based, hence the +1.
        /// </summary>
        private bool TrySetDllOptionalCustomProperties()
        {
            var positions = GetDllUserPositions();
            var components = new Component[] { Component1, Component2 };
            for (int componentIndex = 0; componentIndex < components.Length; componentIndex++)
            {
                if (!(components[componentIndex] is CustomComponent custom)) continue;
                int position = (componentIndex == 0 ? positions.Component1Index : positions.Component2Index) + 1;
                foreach (var index in CustomComponent.OptionalPropertyIndices)
                {
                    double value = custom.GetOptionalProperty(index);
                    if (double.IsNaN(value)) continue;
                    int propertyIndex = index;
                    int error = 0;
                    Subroutine.tf_set_component_property_c(ref propertyIndex, ref position, ref value, ref error);
                    if (!CheckDllFeedSetupStatus(error)) return false;
                }
            }
            return true;
        }

        private bool TryLoadDllUserFeed(double kij, double x1, double x2, bool solidsAllowed)
        {
            // Steps run in a fixed order: components, weights, models, optional and override
            // properties, heat-capacity overrides, and finally kij. The first failing step returns
            // false, and TrySetDllUserFeedCore then clears the partial feed.
            int error = 0;
            int userComponentCount = 2;
            int builtinCount = 0;
            int pseudocomponentCount = 0;
            int customCount = 0;
            double[] compositions = new double[] { x1, x2 };
            // Mass-fraction inputs are converted to molar fractions using the selected fluids'
            // molar masses, including any custom molar mass overrides, before becoming the
            // weights.
            if (calculator.UserUnits.CompositionUnit.Type == UnitType.MassComposition)
                compositions = Unit.ConvertComposition(compositions, GetSelectedMolarMasses(), UnitType.MassComposition, UnitType.MolarComposition);

            var builtinIndices = new List<int>();
            var solidsAllowedList = new List<bool>();

            // Each kind is counted. Built-ins also record their id and the shared solids flag.
            if (Component1 is BuiltinComponent builtinComponent1)
            {
                builtinCount++;
                builtinIndices.Add(builtinComponent1.Id);
                solidsAllowedList.Add(solidsAllowed);
            }
            else if (Component1 is Pseudocomponent)
            {
                pseudocomponentCount++;
            }
            else if (Component1 is CustomComponent)
            {
                customCount++;
            }

            if (Component2 is BuiltinComponent builtinComponent2)
            {
                builtinCount++;
                builtinIndices.Add(builtinComponent2.Id);
                solidsAllowedList.Add(solidsAllowed);
            }
            else if (Component2 is Pseudocomponent)
            {
                pseudocomponentCount++;
            }
            else if (Component2 is CustomComponent)
            {
                customCount++;
            }

            if (builtinCount > 0 && !ThermoFAST.Dll.Wrapper.SetFeedBuiltinComponents(builtinCount, builtinIndices.ToArray(), solidsAllowedList.ToArray(), calculator.Messages))
                return false;

            if (pseudocomponentCount > 0)
            {
                // Pseudocomponent properties go column by column, 21 values per fluid, in selector
                // order. The position only advances after Component1, so a lone pseudocomponent in
                // Component2 lands in column 0.
                double[,] propertyArray = new double[21, pseudocomponentCount];
                string[] names = new string[pseudocomponentCount];
                string[] solidFormationNames = new string[pseudocomponentCount];
                int position = 0;
                if (Component1 is Pseudocomponent pseudocomponent1)
                {
                    // The property array receives this fluid's own feed fraction.
                    double[] property1 = pseudocomponent1.DllPropertyArray(x1);
                    for (int index = 0; index < 21; index++) propertyArray[index, position] = property1[index];
                    names[position] = pseudocomponent1.Name.ToLower();
                    // Names are lowercased and marked with # when solids are allowed. Both name
                    // arrays are then packed into 64-byte rows for the library.
                    if (solidsAllowed) names[position] += "#";
                    solidFormationNames[position] = pseudocomponent1.SolidFormationName;
                    position++;
                }
                if (Component2 is Pseudocomponent pseudocomponent2)
                {
                    double[] property2 = pseudocomponent2.DllPropertyArray(x2);
                    for (int index = 0; index < 21; index++) propertyArray[index, position] = property2[index];
                    names[position] = pseudocomponent2.Name.ToLower();
                    if (solidsAllowed) names[position] += "#";
                    solidFormationNames[position] = pseudocomponent2.SolidFormationName;
                }

                var accountCharacters = ThermoFAST.Dll.Utility.AsciiStringArrayTo2DByteArray(names, 64, pseudocomponentCount);
                var solidCharacters = ThermoFAST.Dll.Utility.AsciiStringArrayTo2DByteArray(solidFormationNames, 64, pseudocomponentCount);
                Subroutine.tf_set_feed_pseudo_comps_c(
                    ref pseudocomponentCount,
                    propertyArray,
                    accountCharacters,
                    solidCharacters,
                    ref error);
                if (!CheckDllFeedSetupStatus(error)) return false;
            }

            if (customCount > 0)
            {
                var names = new string[customCount];
                // Custom fluids send 17 property values per column, filled in selector order like
                // the pseudocomponents.
                var propertyMatrix = new double[17, customCount];
                int position = 0;
                if (Component1 is CustomComponent custom1)
                {
                    double[] property = custom1.DllPropertyArray();
                    for (int index = 0; index < 17; index++) propertyMatrix[index, position] = property[index];
                    names[position++] = custom1.Name.ToLower();
                }
                if (Component2 is CustomComponent custom2)
                {
                    double[] property = custom2.DllPropertyArray();
                    for (int index = 0; index < 17; index++) propertyMatrix[index, position] = property[index];
                    names[position] = custom2.Name.ToLower();
                }
                // Custom names are lowercased and joined with | into one ASCII byte array, whose
                // total length is passed as charactersPerComponent. Every custom fluid receives
                // the same solids flag.
                var names16 = System.Text.Encoding.ASCII.GetBytes(string.Join("|", names));
                int charactersPerComponent = names16.Length;
                var solidsAllowedFlags = Enumerable.Repeat(solidsAllowed ? 1 : 0, customCount).ToArray();
                Subroutine.tf_set_feed_custom_comps_c(
                    ref customCount, ref charactersPerComponent, names16,
                    propertyMatrix, solidsAllowedFlags, ref error);
                if (!CheckDllFeedSetupStatus(error)) return false;

                // Custom fluids follow built-ins and pseudocomponents in the feed. The counter is
                // incremented before use, so the indices are one-based. Example: one built-in and
                // one custom fluid give customPosition 2.
                int customPosition = builtinCount + pseudocomponentCount;
                foreach (var custom in new[] { (Component1 as CustomComponent), (Component2 as CustomComponent) }
                    .Where(component => component != null))
                {
                    customPosition++;
                    var coefficients = custom.PolynomialHeatCapacityCoefficients;
                    // Fluids without polynomial heat-capacity coefficients are skipped. Each
                    // coefficient vector is sent as a single column whose row count is the number
                    // of coefficients.
                    if (coefficients == null) continue;
                    int columns = 1;
                    int rows = coefficients.Length;
                    Subroutine.tf_set_component_property_vector_c(
                        ref columns, ref rows, ref customPosition, coefficients, ref error);
                    if (!CheckDllFeedSetupStatus(error)) return false;
                }
            }

            // Optional custom properties are applied here and again after TrySetDllModels. Both
            // passes must succeed for the feed to load.
            if (!TrySetDllOptionalCustomProperties()) return false;

            var userPositions = GetDllUserPositions();
            // Weights are placed at library positions, not selector order, so they line up with
            // the component order loaded above.
            var weightArray = new double[userComponentCount];
            weightArray[userPositions.Component1Index] = compositions[0];
            weightArray[userPositions.Component2Index] = compositions[1];

            ThermoFAST.Dll.Subroutine.tf_set_feed_weights_c(
                ref userComponentCount,
                weightArray,
                ref error);

            if (!CheckDllFeedSetupStatus(error))
                return false;

            // Models are loaded only after the components and weights are in place; a failure
            // aborts the feed.
            if (!calculator.UserModels.TrySetDllModels(false))
                return false;

            if (!TrySetDllOptionalCustomProperties())
                return false;
            // Apply custom property overrides for the two selected components
            var positions = GetDllUserPositions();
            var selectedComponents = new Component[] { Component1, Component2 };
            for (int componentIndex = 0; componentIndex < selectedComponents.Length; componentIndex++)
            {
                // Overrides are looked up through the user mixture's entry for the fluid, by its
                // alias. A fluid missing from the mixture, or one without overrides, is skipped.
                var mixtureComponent = calculator.UserMixture.GetComponent(selectedComponents[componentIndex]);
                if (mixtureComponent is null || !calculator.UserMixture.ComponentPropertyOverrides.TryGetValue(mixtureComponent.Alias,
                        out var overrides)) continue;
                int position = (componentIndex == 0 ? positions.Component1Index : positions.Component2Index) + 1;
                foreach (var pair in overrides)
                {
                    int propertyIndex = pair.Key;
                    double value = pair.Value.OverrideValue;
                    Subroutine.tf_set_component_property_c(ref propertyIndex, ref position, ref value, ref error);
                    if (!CheckDllFeedSetupStatus(error)) return false;
                }
            }

            // Ideal heat-capacity overrides are applied the same way, at the one-based library
            // position of each selected fluid.
            for (int componentIndex = 0; componentIndex < selectedComponents.Length; componentIndex++)
            {
                var mixtureComponent = calculator.UserMixture.GetComponent(selectedComponents[componentIndex]);
                if (mixtureComponent is not null &&
                    calculator.UserMixture.IdealHeatCapacityOverrides.TryGetValue(mixtureComponent.Alias,
                        out var idealHeatCapacityOverride))
                {
                    int componentPosition = (componentIndex == 0
                        ? positions.Component1Index
                        : positions.Component2Index) + 1;
                    IdealHeatCapacityComponent.Apply(componentPosition, idealHeatCapacityOverride);
                }
            }

            // kij goes into the slot chosen by BipType as the first entry of the vector, with the
            // remaining entries zero.
            int interactionID = ThermoFAST.Dll.Utility.GetPropertyVectorIndex(BipType);
            double[] interactionParameters = new double[] { kij, 0, 0, 0 };
            int interactionMaxRows = 4;
            int interactionRows = 1;
            int interactionColumns = 2;
            ThermoFAST.Dll.Subroutine.tf_set_binary_property_vector_c(ref interactionID, ref interactionMaxRows, ref interactionRows, ref interactionColumns, interactionParameters, ref error);

            return CheckDllFeedSetupStatus(error);
        }

        /// <summary>
        /// Wraps the core calculation in a DllOperation scope; the nested TrySetDllUserFeed opens
        /// its own scope inside it.
        /// </summary>
        public double SfeCalculatedTemperature(double kij, double P, double x1, double x2, double Texp)
        {
            using var _operation = DllOperation.Enter();
            return SfeCalculatedTemperatureCore(kij, P, x1, x2, Texp);
        }
        
        private double SfeCalculatedTemperatureCore(double kij, double P, double x1, double x2, double Texp)
        {
            // Returns NaN without a solver call if the feed could not be loaded. Solids are
            // allowed so that transitions can be found.
            if (!TrySetDllUserFeed(kij, x1, x2, true))
                return double.NaN;

            // The library takes pressure in MPa and reports transition temperatures in kelvin, so
            // values are converted to and from user units on both sides.
            double pressure = Unit.Convert(P, calculator.UserUnits.PressureUnit, Unit.Megapascals);

            int numberOfTransitions = 0;
            int[] solidIDArray = new int[16];
            int error = 0;

            try
            {
                // An exception from the solver yields NaN without a queued message, and so does a
                // non-zero status.
                ThermoFAST.Dll.Subroutine.tf_find_solid_transitions_c(ref pressure, ref numberOfTransitions, solidIDArray, ref error);
            }
            catch { return double.NaN; }

            if (error != 0) return double.NaN;

            double temperature = double.NaN;
            double difference = double.PositiveInfinity;
            // Transition indices are one-based in the library calls.
            for (int i = 0; i < numberOfTransitions; i++)
            {
                int transitionIndex = i + 1;
                double tTransition = 0;
                double[] x = new double[3];
                double[] y = new double[3];
                byte[] labelCharacters = new byte[64];
                byte[] referencesCharacters = new byte[256];
                ThermoFAST.Dll.Subroutine.tf_get_solid_transition_info_c(
                    ref transitionIndex, ref tTransition, x, y, labelCharacters, referencesCharacters, ref error);
                if (error != 0) return double.NaN;
                // The label is read as "<old> to <new>", and only the first word of each side is
                // compared. Transitions whose first words match, or whose label has no " to ", are
                // skipped.
                var phases = ThermoFAST.Dll.Utility.AsciiByteArrayToString(labelCharacters).Split(new[] { " to " }, StringSplitOptions.None);
                if (phases.Length != 2) continue;
                string oldPhase = phases[0].Split()[0], newPhase = phases[1].Split()[0];
                if (oldPhase == newPhase) continue;
                double transitionTemperature = Unit.Convert(tTransition, Unit.Kelvin, calculator.UserUnits.TemperatureUnit);
                // Of the remaining transitions, the one closest to the measured temperature wins.
                // Example: transitions at 180 and 215 with Texp 200 give deltas of 20 and 15, so
                // 215 is returned. If no transition qualifies, the result stays NaN.
                double delta = Math.Abs(transitionTemperature - Texp);
                if (delta < difference)
                {
                    temperature = transitionTemperature;
                    difference = delta;
                }
            }

            return temperature;
        }

        public double SfeCalculatedSolubility(double kij, double P, double T, double x1, double x2)
        {
            using var _operation = DllOperation.Enter();
            return SfeCalculatedSolubilityCore(kij, P, T, x1, x2);
        }

        private double SfeCalculatedSolubilityCore(double kij, double P, double T, double x1, double x2)
        {
            if (!TrySetDllUserFeed(kij, x1, x2, true))
                return double.NaN;

            // Solubility is requested for component 2 at its one-based library position.
            int component2Index = GetDllUserPositions().Component2Index + 1;
            double pressure = Unit.Convert(P, calculator.UserUnits.PressureUnit, Unit.Megapascals);
            double temperature = Unit.Convert(T, calculator.UserUnits.TemperatureUnit, Unit.Kelvin);
            double z2 = 0, w2 = 0;
            int[] solidIDArray = new int[16];
            int error = 0;
            try
            {
                ThermoFAST.Dll.Subroutine.tf_solubility_c(ref component2Index, ref pressure, ref temperature, ref z2, ref w2, solidIDArray, ref error);
            }
            catch
            {
                calculator.Messages.Enqueue(new DllError());
                return double.NaN;
            }
            // A non-zero status returns NaN without a message, unlike a thrown exception. A mass
            // composition unit selects the mass fraction w2; any other unit selects the mole
            // fraction z2.
            if (error != 0)
                return double.NaN;
            else if (calculator.UserUnits.CompositionUnit.Type != UnitType.MassComposition)
                return z2;
            else
                return w2;
        }

        public (double x1, double x2, double y1, double y2) VleCalculatedCompositions(double kij, double p, double T, double z1, double z2)
        {
            using var _operation = DllOperation.Enter();
            return VleCalculatedCompositionsCore(kij, p, T, z1, z2);
        }

        private (double x1, double x2, double y1, double y2) VleCalculatedCompositionsCore(double kij, double p, double T, double z1, double z2)
        {
            // The feed uses the overall compositions z1 and z2 with solids disallowed. A failure
            // while loading or flashing gives four NaN values.
            if (!TrySetDllUserFeed(kij, z1, z2, false))
                return (double.NaN, double.NaN, double.NaN, double.NaN);
            
            // The library takes MPa and kelvin, as on the SFE paths.
            double pressure = Unit.Convert(p, calculator.UserUnits.PressureUnit, Unit.Megapascals);
            double temperature = Unit.Convert(T, calculator.UserUnits.TemperatureUnit, Unit.Kelvin);
            if (!ThermoFAST.Dll.Wrapper.Flash(1, pressure, temperature, out int numberOfRootsFound, calculator.Messages))
                return (double.NaN, double.NaN, double.NaN, double.NaN);

            double x1 = double.NaN;
            double x2 = double.NaN;
            double y1 = double.NaN;
            double y2 = double.NaN;
            var positions = GetDllUserPositions();
            // Phase vectors are requested in mass units (2) or molar units (1) to match the user's
            // composition unit.
            int compositionUnit = (calculator.UserUnits.CompositionUnit.Type == UnitType.MassComposition) ? 2 : 1;
            // Each root is classified by its phase string, and only Vapour and Liquid are read. A
            // phase that is never found leaves its pair NaN, and a later root of the same kind
            // overwrites an earlier one.
            for (int b = 0; b < numberOfRootsFound; b++)
            {
                int phaseIndex = b + 1;
                string phaseString = ThermoFAST.Dll.Wrapper.GetPhaseString(1, phaseIndex);
                if (phaseString == "Vapour")
                {
                    double[] compositionsVapour = ThermoFAST.Dll.Wrapper.GetPhaseVector(compositionUnit, 2, phaseIndex, calculator.UserUnits);
                    // Vectors come back in library order, so values are read through the library
                    // positions of the two fluids.
                    y1 = compositionsVapour[positions.Component1Index];
                    y2 = compositionsVapour[positions.Component2Index];
                }
                else if (phaseString == "Liquid")
                {
                    double[] compositionsLiquid = ThermoFAST.Dll.Wrapper.GetPhaseVector(compositionUnit, 2, phaseIndex, calculator.UserUnits);
                    x1 = compositionsLiquid[positions.Component1Index];
                    x2 = compositionsLiquid[positions.Component2Index];
                }
            }

            return (x1, x2, y1, y2);
        }

        /// <summary>
        /// Dispatches on DataType. The async flag selects the background copies of the data rows.
        /// </summary>
        private double ObjectiveFunctionValue(double kij, bool async = false)
        {
            if (DataType == DataType.SolidFluidEquilibrium)
                return SfeObjectiveFunctionValue(kij, async);
            else
                return VleObjectiveFunctionValue(kij, async);
        }

        private double SfeObjectiveFunctionValue(double kij, bool async = false)
        {
            // Each row's error is weighted. Rows lacking prediction inputs, or with a non-positive
            // weight, enter neither weight total.
            double sum = 0, weightsUsed = 0, weightsTotal = 0;
            IList<TuningData> items = async ? SfeDataTable.ItemsAsync : SfeDataTable.Items;
            foreach (var row in items)
            {
                CheckGridCancellation();
                if (!row.HasSfePredictionInputs || row.Weight <= 0)
                    continue;
                double temperature = row.Temperature;
                double pressure = row.Pressure;
                double x1 = row.LiquidComposition1;
                double x2 = row.LiquidComposition2;
                double weight = row.Weight;

                // For a solid formation temperature target, the reference value is the measured
                // temperature; otherwise it is the measured fraction of component 2.
                bool targetTemperature = TuningVariable == TuningVariable.SolidFormationTemperature;
                bool fractional = ObjectiveFunctionType == ObjectiveFunctionType.SumOfFractionalSquaredDeviations ||
                                   ObjectiveFunctionType == ObjectiveFunctionType.SumOfFractionalAbsoluteDeviations;
                double fractionalBase = targetTemperature ? temperature : x2;
                // Fractional temperature deviations use kelvin, so the relative error does not
                // depend on the user's temperature scale; a Celsius reading near zero would
                // otherwise dominate the ratio.
                if (fractional && targetTemperature)
                    fractionalBase = Unit.Convert(temperature, calculator.UserUnits.TemperatureUnit, Unit.Kelvin);
                // A single row with an unusable base (NaN, infinite, zero or negative) makes the
                // whole candidate NaN, even when other rows are valid.
                if (fractional &&
                    (double.IsNaN(fractionalBase) || double.IsInfinity(fractionalBase) || fractionalBase <= 0))
                    return double.NaN;

                double prediction = targetTemperature
                    ? SfeCalculatedTemperature(kij, pressure, x1, x2, temperature)
                    : SfeCalculatedSolubility(kij, pressure, temperature, x1, x2);
                CheckGridCancellation();
                // The prediction is converted the same way, so both sides of the deviation are in
                // kelvin. Example: measured 200 K and predicted 202 K give a fractional squared
                // error of (2/200)^2 = 0.0001.
                if (fractional && targetTemperature)
                    prediction = Unit.Convert(prediction, calculator.UserUnits.TemperatureUnit, Unit.Kelvin);
                double deviation = prediction - fractionalBase;
                if (fractional)
                    deviation /= fractionalBase;
                // The two squared objective types square the deviation; the others take its
                // absolute value.
                double error =
                    ObjectiveFunctionType == ObjectiveFunctionType.SumOfSquaredDeviations || ObjectiveFunctionType == ObjectiveFunctionType.SumOfFractionalSquaredDeviations
                    ? deviation * deviation
                    : Math.Abs(deviation);
                // Rows whose calculation fails are excluded (rescaled below); a wholly
                // non-convergent candidate returns NaN instead of a misleading zero error.
                if (!double.IsNaN(error))
                {
                    sum += weight * error;
                    weightsUsed += weight;
                }
                weightsTotal += weight;
            }
            // Example: weights 1, 1 and 2, where the weight-2 row fails and the others give errors
            // 0.5 and 0.3. The sum of 0.8 is scaled by 4/2 to 1.6. If no row qualified at all, the
            // result is NaN.
            if (weightsUsed > 0)
                sum *= weightsTotal / weightsUsed;
            else
                sum = double.NaN;
            return sum;
        }

        private double VleObjectiveFunctionValue(double kij, bool async = false)
        {
            double sum = 0, weightsUsed = 0, weightsTotal = 0;
            // Filtering and weighting match the SFE version, except that rows flagged IsEmpty are
            // skipped.
            IList<TuningData> items = async ? VleDataTable.ItemsAsync : VleDataTable.Items;
            foreach (var row in items)
            {
                CheckGridCancellation();
                if (row.IsEmpty || row.Weight <= 0) continue;
                double pressure = row.Pressure;
                double temperature = row.Temperature;
                double x1 = row.LiquidComposition1;
                double x2 = row.LiquidComposition2;
                double y1 = row.VapourComposition1;
                double y2 = row.VapourComposition2;
                double z1 = row.OverallComposition1;
                double z2 = row.OverallComposition2;
                double weight = row.Weight;

                // All four compositions come from one flash at the row's overall composition; only
                // the deltas the tuning variable needs are used.
                var (calculatedX1, calculatedX2, calculatedY1, calculatedY2) = VleCalculatedCompositions(kij, pressure, temperature, z1, z2);
                double deltaX1 = calculatedX1 - x1;
                double deltaX2 = calculatedX2 - x2;
                double deltaY1 = calculatedY1 - y1;
                double deltaY2 = calculatedY2 - y2;
                double error = double.NaN;
                // The error depends on both the objective type and the tuning variable. A combined
                // variable adds the liquid and vapour terms of one component. Any other tuning
                // variable leaves the error NaN, which drops the row.
                if (ObjectiveFunctionType == ObjectiveFunctionType.SumOfSquaredDeviations)
                {
                    if (TuningVariable == TuningVariable.LiquidFractionComponent1)
                        error = deltaX1 * deltaX1;
                    else if (TuningVariable == TuningVariable.LiquidFractionComponent2)
                        error = deltaX2 * deltaX2;
                    else if (TuningVariable == TuningVariable.VapourFractionComponent1)
                        error = deltaY1 * deltaY1;
                    else if (TuningVariable == TuningVariable.VapourFractionComponent2)
                        error = deltaY2 * deltaY2;
                    else if (TuningVariable == TuningVariable.LiquidAndVapourFractionsComponent1)
                        error = deltaX1 * deltaX1 + deltaY1 * deltaY1;
                    else if (TuningVariable == TuningVariable.LiquidAndVapourFractionsComponent2)
                        error = deltaX2 * deltaX2 + deltaY2 * deltaY2;
                }
                else if (ObjectiveFunctionType == ObjectiveFunctionType.SumOfFractionalSquaredDeviations)
                {
                    // The fractional squared form squares the deviation relative to the measured
                    // fraction, as the SFE objective does. A zero measured fraction gives
                    // infinity (kept in the sum) or NaN (dropped) for that row.
                    if (TuningVariable == TuningVariable.LiquidFractionComponent1)
                        error = deltaX1 * deltaX1 / (x1 * x1);
                    else if (TuningVariable == TuningVariable.LiquidFractionComponent2)
                        error = deltaX2 * deltaX2 / (x2 * x2);
                    else if (TuningVariable == TuningVariable.VapourFractionComponent1)
                        error = deltaY1 * deltaY1 / (y1 * y1);
                    else if (TuningVariable == TuningVariable.VapourFractionComponent2)
                        error = deltaY2 * deltaY2 / (y2 * y2);
                    else if (TuningVariable == TuningVariable.LiquidAndVapourFractionsComponent1)
                        error = deltaX1 * deltaX1 / (x1 * x1) + deltaY1 * deltaY1 / (y1 * y1);
                    else if (TuningVariable == TuningVariable.LiquidAndVapourFractionsComponent2)
                        error = deltaX2 * deltaX2 / (x2 * x2) + deltaY2 * deltaY2 / (y2 * y2);
                }
                else if (ObjectiveFunctionType == ObjectiveFunctionType.SumOfAbsoluteDeviations)
                {
                    if (TuningVariable == TuningVariable.LiquidFractionComponent1)
                        error = Math.Abs(deltaX1);
                    else if (TuningVariable == TuningVariable.LiquidFractionComponent2)
                        error = Math.Abs(deltaX2);
                    else if (TuningVariable == TuningVariable.VapourFractionComponent1)
                        error = Math.Abs(deltaY1);
                    else if (TuningVariable == TuningVariable.VapourFractionComponent2)
                        error = Math.Abs(deltaY2);
                    else if (TuningVariable == TuningVariable.LiquidAndVapourFractionsComponent1)
                        error = Math.Abs(deltaX1) + Math.Abs(deltaY1);
                    else if (TuningVariable == TuningVariable.LiquidAndVapourFractionsComponent2)
                        error = Math.Abs(deltaX2) + Math.Abs(deltaY2);
                }
                else
                {
                    // This final branch covers every remaining objective type, using absolute
                    // fractional deviations.
                    if (TuningVariable == TuningVariable.LiquidFractionComponent1)
                        error = Math.Abs(deltaX1 / x1);
                    else if (TuningVariable == TuningVariable.LiquidFractionComponent2)
                        error = Math.Abs(deltaX2 / x2);
                    else if (TuningVariable == TuningVariable.VapourFractionComponent1)
                        error = Math.Abs(deltaY1 / y1);
                    else if (TuningVariable == TuningVariable.VapourFractionComponent2)
                        error = Math.Abs(deltaY2 / y2);
                    else if (TuningVariable == TuningVariable.LiquidAndVapourFractionsComponent1)
                        error = Math.Abs(deltaX1 / x1) + Math.Abs(deltaY1 / y1);
                    else if (TuningVariable == TuningVariable.LiquidAndVapourFractionsComponent2)
                        error = Math.Abs(deltaX2 / x2) + Math.Abs(deltaY2 / y2);
                }
                if (!double.IsNaN(error))
                {
                    sum += weight * error;
                    weightsUsed += weight;
                }
                weightsTotal += weight;
            }
            if (weightsUsed > 0)
                sum *= weightsTotal / weightsUsed;
            else
                sum = double.NaN;
            return sum;
        }

        /// <summary>
        /// Call before a background run. It refreshes the async row copies read when async is true,
        /// and clears the async side of the error table.
        /// </summary>
        public void BeforeAsync()
        {
            SfeDataTable.RefreshItemsAsync();
            VleDataTable.RefreshItemsAsync();
            GridSearchBipErrorTable.ClearAsync();
        }

        /// <summary>
        /// Call after a background run to refresh the regular item lists of both data tables and of
        /// the error table.
        /// </summary>
        public void AfterAsync()
        {
            SfeDataTable.RefreshItems();
            VleDataTable.RefreshItems();
            GridSearchBipErrorTable.RefreshItems();
        }

        /// <summary>
        /// Only the grid search algorithm is handled; any other selection returns without doing
        /// anything.
        /// </summary>
        public void Run(object sender = null, DoWorkEventArgs e = null)
        {
            if (TuningAlgorithm == TuningAlgorithm.GridSearch)
                RunGridSearch(sender, e);
        }

        public void RunGridSearch(object sender = null, DoWorkEventArgs e = null)
        {
            // Guards against overlapping runs. It only detects runs started with a
            // BackgroundWorker, because gridWorker stays null otherwise.
            if (gridWorker != null)
                throw new InvalidOperationException("A tuning grid search is already running.");
            gridWorker = sender as BackgroundWorker;
            try
            {
                CheckGridCancellation();
                RunGridSearchCore(sender, e);
            }
            catch (OperationCanceledException) when (gridWorker?.CancellationPending == true)
            {
                // Cancellation thrown by CheckGridCancellation becomes a cancelled result. An
                // OperationCanceledException raised without a pending request propagates to the
                // caller.
                if (e != null) e.Cancel = true;
            }
            finally
            {
                // Always cleared, so a finished or cancelled run does not block the next one.
                gridWorker = null;
            }
        }

        private void RunGridSearchCore(object sender, DoWorkEventArgs e)
        {
            // A non-null sender means a background run, which writes to the async copies of the
            // rows and the error table.
            bool async = sender != null;
            if (async)
                GridSearchBipErrorTable.ClearAsync();
            else
                GridSearchBipErrorTable.Clear();

            double gridSearchBipSpacing = GridSearchBipSpacing;

            double bip = GridSearchBipMin;
            int length = GridSearchBipCount;
            double[] bipArray = new double[length];
            double[] errorArray = new double[length];
            BackgroundWorker worker = sender as BackgroundWorker;

            double optimalBip;
            double objectiveFunctionMinimum;
            for (int i = 0; i < length; i++)
            {
                // A cancellation seen at the top of an iteration returns at once, leaving the
                // previous results and minima unchanged.
                if (async && worker != null && worker.CancellationPending)
                {
                    if (e != null) e.Cancel = true;
                    return;
                }
                // Candidates are computed from the index, not by accumulation, so rounding in the
                // spacing does not build up. The last candidate is min + (count - 1) × spacing,
                // which equals the maximum up to rounding.
                double currentBip = bip + i * gridSearchBipSpacing;
                // Progress is an integer percentage. Example: with 21 points, i = 10 reports 1000
                // / 21 = 47 before the evaluation and 1100 / 21 = 52 after it.
                worker?.ReportProgress(100 * i / length, new CalculationProgress(
                    $"Grid search: evaluating BIP {currentBip:G6} ({i + 1} of {length})",
                    i, length));
                CheckGridCancellation();
                double error = ObjectiveFunctionValue(currentBip, async);
                CheckGridCancellation();
                if (async)
                    GridSearchBipErrorTable.AddAsync(currentBip, error);
                else
                    GridSearchBipErrorTable.Add(currentBip, error);
                bipArray[i] = currentBip;
                errorArray[i] = error;
                worker?.ReportProgress(100 * (i + 1) / length, new CalculationProgress(
                    $"Grid search: completed BIP {currentBip:G6}, objective = {error:G6}",
                    i + 1, length));
                CheckGridCancellation();
            }

            // Only strict local minima at interior points count, and the lowest of them wins. The
            // two end points are never chosen, so a minimum at a bound reports not found. NaN
            // errors fail every comparison, so neither a NaN point nor its neighbours can be
            // picked.
            optimalBip = double.NaN;
            objectiveFunctionMinimum = double.PositiveInfinity;
            for (int i = 1; i < length - 1; i++)
            {
                if (errorArray[i] < objectiveFunctionMinimum && errorArray[i] < errorArray[i - 1] &&
                    errorArray[i] < errorArray[i + 1])
                {
                    optimalBip = bipArray[i];
                    objectiveFunctionMinimum = errorArray[i];
                }
            }

            // The old minimum is saved before being overwritten, so the change property always
            // compares consecutive runs.
            ObjectiveFunctionPreviousMinimum = ObjectiveFunctionMinimum;
            if (double.IsNaN(optimalBip))
            {
                OptimalBip = OptimalBipUncertainty = ObjectiveFunctionMinimum = double.NaN;
            }
            else
            {
                OptimalBip = optimalBip;
                // The uncertainty is one grid step, for example 0.1 with the default grid.
                OptimalBipUncertainty = gridSearchBipSpacing;
                ObjectiveFunctionMinimum = objectiveFunctionMinimum;
            }
        }

        /// <summary>
        /// Loads solubility reference texts keyed by source code from the default catalogue. A
        /// duplicate key would make ToDictionary throw.
        /// </summary>
        private Dictionary<string, string> GetDataSourceReferences()
        {
            return ExperimentalDataCatalogue.Default.Database.Query(
                    "SELECT key, reference FROM legacy_references WHERE kind='solubility'")
                .ToDictionary(row => (string)row["key"], row => (string)row["reference"]);
        }

        private Dictionary<(string, string), List<TuningData>> GetSolubilityData()
        {
            var dictionary = new Dictionary<(string, string), List<TuningData>>();
            // Rows are grouped by the (comp1, comp2) pair as stored, keeping catalogue ordinal
            // order within each list. A list is created only when a row is added, so no list is
            // ever empty.
            foreach (var row in ExperimentalDataCatalogue.Default.Database.Query("SELECT * FROM legacy_solubility ORDER BY ordinal"))
            {
                var key = ((string)row["comp1"], (string)row["comp2"]);
                if (!dictionary.ContainsKey(key))
                    dictionary[key] = new List<TuningData>();

                string bibliographyKey = (string)row["bibliography_key"];
                string sourceCode = (string)row["src"];
                // Temperature and pressure are read from the kelvin and MPa columns, and null
                // numeric values become NaN. SourceInfo comes from SourceCatalogue when the
                // bibliography key is known; otherwise it is a new source built from the key and
                // its reference text.
                dictionary[key].Add(new TuningData(
                    weight: Convert.ToDouble(row["wt"] ?? double.NaN),
                    temperature: Convert.ToDouble(row["temperature_k"] ?? double.NaN),
                    pressure: Convert.ToDouble(row["pressure_mpa"] ?? double.NaN),
                    x1: Convert.ToDouble(row["x1"] ?? double.NaN),
                    x2: Convert.ToDouble(row["x2"] ?? double.NaN),
                    dataSource: sourceCode) { BibliographyKey = bibliographyKey, SourceInfo = SourceCatalogue.Find(bibliographyKey) ?? new ThermoFAST.ModelSources.ModelSource(bibliographyKey, DataSourceReference(sourceCode), "", "") });
            }

            return dictionary;
        }

        public void AddSfeLiteratureData()
        {
            // The table is switched to SI field units while catalogue rows are added, then
            // switched back to the user's units. A pair stored in reverse order is added through
            // Swap so the component roles match the selection. With no data in either order,
            // nothing is added.
            if (solubilityData.ContainsKey((Component1.Name, Component2.Name)))
            {
                SfeDataTable.UpdateUnits(UnitSet.SIFieldUnits);
                foreach (var row in solubilityData[(Component1.Name, Component2.Name)])
                    SfeDataTable.Add(row.Copy());

                SfeDataTable.UpdateUnits(calculator.UserUnits);
            }
            else if (solubilityData.ContainsKey((Component2.Name, Component1.Name)))
            {
                SfeDataTable.UpdateUnits(UnitSet.SIFieldUnits);
                foreach (var row in solubilityData[(Component2.Name, Component1.Name)])
                    SfeDataTable.Add(row.Swap());

                SfeDataTable.UpdateUnits(calculator.UserUnits);
            }
        }

        /// <summary>
        /// Returns null for an unknown source code.
        /// </summary>
        public string DataSourceReference(string key)
        {
            if (dataSourceReferences.ContainsKey(key))
                return dataSourceReferences[key];
            else
                return null;
        }

        /// <summary>
        /// Notifications are routed through DllOperation.Notify instead of invoking the handler
        /// directly.
        /// </summary>
        protected void OnPropertyChanged(string name) => DllOperation.Notify(() => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name)));
    }
}
