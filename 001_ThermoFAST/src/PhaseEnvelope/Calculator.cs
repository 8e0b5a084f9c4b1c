/*
 * The phase envelope calculator behind the Phase Envelope window, kept by the controller for the
 * program's lifetime. Its options (envelope type, pressure and temperature limits, fixed pressure
 * or temperature and component of the composition maps, point counts) are bound by the window and
 * read in the user's units. Run works on a worker thread: it loads the user mixture into the DLL
 * and traces the vapour–liquid envelope (bubble and dew curves and critical point), the solid–fluid
 * envelope (the solid appearance temperature at pressures over the range, as melting and
 * sublimation branches) or a boundary map (full multiphase p–T, or T- or p-composition of a binary
 * mixture), reporting the map's progress and stopping when the token is cancelled. Results are
 * published to the bound tables by UpdateOutputData on the window's thread.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using ThermoFAST.Dll;
using ThermoFAST.Message;
using ThermoFAST.Physical;
using Kind = ThermoFAST.PhaseEnvelope.EnvelopeType;

namespace ThermoFAST.PhaseEnvelope
{
    /// <summary>
    /// Calculates phase envelopes and phase boundary maps of the user mixture.
    /// </summary>
    public class Calculator : INotifyPropertyChanged
    {
        /// <summary>Points of each vapour–liquid curve and of the solid–fluid pressure range.</summary>
        private const int CurvePoints = 100, SolidFluidPoints = 50;

        private readonly TFCalculator controller;
        private Kind type = Kind.VapourLiquid;
        private int compositionComponentIndex;
        private double fixedPressure = 1, fixedTemperature = 300, minimumPressure = 0.1, maximumPressure = 20,
            minimumTemperature = 50, maximumTemperature = 500;
        private bool outputValid;
        // Results of the last run, published by UpdateOutputData.
        private double criticalT = double.NaN, criticalP = double.NaN;
        private List<PhaseEnvelopeData> firstCurve = new List<PhaseEnvelopeData>(), secondCurve = new List<PhaseEnvelopeData>();
        private List<PhaseBoundary> boundaries = new List<PhaseBoundary>();

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>Makes the calculator of a controller, whose mixture, units and messages it uses.</summary>
        public Calculator(TFCalculator controller)
        {
            this.controller = controller;
            CriticalPointData = new PhaseEnvelopeDataTable(controller.UserUnits);
            BubblePointCurveData = new PhaseEnvelopeDataTable(controller.UserUnits);
            DewPointCurveData = new PhaseEnvelopeDataTable(controller.UserUnits);
            controller.UserMixture.Items.CollectionChanged += (sender, e) =>
            {
                Invalidate();
                OnPropertyChanged(nameof(IsBinaryMixture));
                OnPropertyChanged(nameof(CompositionComponentName));
            };
        }

        /// <summary>The envelope type as its position in EnvelopeType (0 vapour–liquid to 4 p-composition).</summary>
        public int EnvelopeType
        {
            get => (int)type;
            set
            {
                if (value == (int)type) return;
                type = (Kind)value;
                OutputValid = false;
                OnPropertyChanged(null);
            }
        }

        public bool IsVapourLiquid => type == Kind.VapourLiquid;
        public bool IsSolidFluid => type == Kind.SolidFluid;
        public bool IsFullMultiphase => type == Kind.FullMultiphase;
        public bool IsTComposition => type == Kind.TComposition;
        public bool IsPComposition => type == Kind.PComposition;

        /// <summary>True for the maps against overall composition.</summary>
        public bool IsComposition => IsTComposition || IsPComposition;

        /// <summary>True for the types that give boundaries from a grid of flashes.</summary>
        public bool IsBoundaryMap => IsFullMultiphase || IsComposition;

        /// <summary>False only for T-composition, whose vertical axis is temperature.</summary>
        public bool HasPressureAxis => !IsTComposition;

        /// <summary>Whether the mixture has two components, as the composition maps need.</summary>
        public bool IsBinaryMixture => controller.UserMixture.Count == 2;

        /// <summary>Position in the mixture of the component whose overall mole fraction the composition maps vary.</summary>
        public int CompositionComponentIndex
        {
            get => compositionComponentIndex;
            set => Set(ref compositionComponentIndex, value);
        }

        /// <summary>Name of that component; empty when the mixture has no such component.</summary>
        public string CompositionComponentName
        {
            get
            {
                var names = controller.UserMixture.ComponentNames;
                return compositionComponentIndex >= 0 && compositionComponentIndex < names.Length ? names[compositionComponentIndex] : "";
            }
        }

        /// <summary>Pressure of the T-composition map, in the user's unit.</summary>
        public double FixedPressure { get => FromMPa(fixedPressure); set => fixedPressure = ToMPa(value); }

        /// <summary>Temperature of the p-composition map, in the user's unit.</summary>
        public double FixedTemperature { get => FromK(fixedTemperature); set => fixedTemperature = ToK(value); }

        /// <summary>Lowest pressure, in the user's unit.</summary>
        public double MinimumPressure { get => FromMPa(minimumPressure); set => minimumPressure = ToMPa(value); }

        /// <summary>Highest pressure, in the user's unit.</summary>
        public double MaximumPressure { get => FromMPa(maximumPressure); set => maximumPressure = ToMPa(value); }

        /// <summary>Lowest temperature, in the user's unit.</summary>
        public double MinimumTemperature { get => FromK(minimumTemperature); set => minimumTemperature = ToK(value); }

        /// <summary>Highest temperature, in the user's unit.</summary>
        public double MaximumTemperature { get => FromK(maximumTemperature); set => maximumTemperature = ToK(value); }

        /// <summary>Most points kept on each boundary of a map, 1 to 2000.</summary>
        public int MaximumPoints { get; set; } = 200;

        /// <summary>Points on each axis of a map's grid of flashes, 2 to 129.</summary>
        public int SamplingPoints { get; set; } = 17;

        /// <summary>True while the outputs hold results of the present inputs.</summary>
        public bool OutputValid { get => outputValid; set => Set(ref outputValid, value); }

        /// <summary>True when the last run was stopped by its token.</summary>
        public bool WasCancelled { get; private set; }

        /// <summary>The critical point of a vapour–liquid envelope (one row).</summary>
        public PhaseEnvelopeDataTable CriticalPointData { get; }

        /// <summary>The bubble point curve, or the melting branch of a solid–fluid envelope.</summary>
        public PhaseEnvelopeDataTable BubblePointCurveData { get; }

        /// <summary>The dew point curve, or the sublimation branch of a solid–fluid envelope.</summary>
        public PhaseEnvelopeDataTable DewPointCurveData { get; }

        /// <summary>Critical temperature, in the user's unit.</summary>
        public double CriticalTemperature => FromK(criticalT);

        /// <summary>Critical pressure, in the user's unit.</summary>
        public double CriticalPressure => FromMPa(criticalP);

        /// <summary>Title of the first curve.</summary>
        public string FirstCurveTitle => IsSolidFluid ? "Melting Curve" : "Bubble Point Curve";

        /// <summary>Title of the second curve.</summary>
        public string SecondCurveTitle => IsSolidFluid ? "Sublimation Curve" : "Dew Point Curve";

        /// <summary>The boundaries of the last published map.</summary>
        public IEnumerable<PhaseBoundary> Boundaries { get; private set; } = new List<PhaseBoundary>();

        /// <summary>The points of every boundary of the last published map, in boundary order.</summary>
        public NativeObservableCollection<PhaseBoundaryPoint> BoundaryPoints { get; } = new NativeObservableCollection<PhaseBoundaryPoint>();

        /// <summary>The boundary points as tab-separated lines, with their boundary and a header line.</summary>
        public string BoundaryDataToString()
        {
            var units = controller.UserUnits;
            return string.Join(Environment.NewLine, new[] { "Boundary" + (IsComposition ? "\tz" : "") + "\tT / " + units.TemperatureUnit.ShortName + "\tp / " + units.PressureUnit.ShortName }
                .Concat(Boundaries.SelectMany(boundary => boundary.Points.Select(point => boundary.Index + ": " + boundary.Type +
                    (IsComposition ? "\t" + Validation.FormatDouble(point.OverallMoleFraction) : "") +
                    "\t" + Validation.FormatDouble(point.Temperature) + "\t" + Validation.FormatDouble(point.Pressure)))));
        }

        /// <summary>Marks the outputs as no longer those of the mixture.</summary>
        internal void Invalidate() => OutputValid = false;

        /// <summary>
        /// Calculates the envelope of the present type; a fault of the inputs or of the DLL
        /// queues a message and leaves OutputValid false, and a cancelled token stops a boundary
        /// map with WasCancelled set. progress, when given, hears the map's stages.
        /// </summary>
        public void Run(CancellationToken token, Action<Progress> progress)
        {
            OutputValid = false;
            WasCancelled = false;
            criticalT = criticalP = double.NaN;
            firstCurve = new List<PhaseEnvelopeData>();
            secondCurve = new List<PhaseEnvelopeData>();
            boundaries = new List<PhaseBoundary>();
            if (!InputsValid()) return;
            bool done;
            using (DllOperation.Enter())
            {
                if (!controller.TrySetDllUserFeed()) return;
                done = IsVapourLiquid ? RunVapourLiquid() : IsSolidFluid ? RunSolidFluid(token) : RunBoundaryMap(token, progress);
            }
            OutputValid = done;
        }

        /// <summary>Publishes the results of the last run to the tables, or empties them when it gave none.</summary>
        public void UpdateOutputData()
        {
            var units = controller.UserUnits;
            CriticalPointData.Fill(OutputValid && IsVapourLiquid ? new[] { new PhaseEnvelopeData(units, criticalT, criticalP) } : new PhaseEnvelopeData[0]);
            BubblePointCurveData.Fill(OutputValid ? firstCurve : new List<PhaseEnvelopeData>());
            DewPointCurveData.Fill(OutputValid ? secondCurve : new List<PhaseEnvelopeData>());
            Boundaries = OutputValid ? boundaries : new List<PhaseBoundary>();
            BoundaryPoints.Clear();
            foreach (var point in Boundaries.SelectMany(boundary => boundary.Points)) BoundaryPoints.Add(point);
        }

        /// <summary>Checks the mixture and the options the type takes; each fault queues a message.</summary>
        private bool InputsValid()
        {
            var faults = new List<string>();
            var mixture = controller.UserMixture;
            if (mixture.Count == 0 || !(mixture.TotalWeight > 0))
                faults.Add("Please select at least one component and enter its amount.");
            if (!(minimumPressure > 0 && minimumPressure < maximumPressure))
                faults.Add("The minimum pressure must be above zero and below the maximum pressure.");
            if (!(minimumTemperature > 0 && minimumTemperature < maximumTemperature))
                faults.Add("The minimum temperature must be above zero and below the maximum temperature.");
            if (IsBoundaryMap && !CurveLimits.IsPointCountValid(MaximumPoints, 1, 2000))
                faults.Add(CurveLimits.PointCountError(1, "Maximum points per boundary", 2000));
            if (IsBoundaryMap && !CurveLimits.IsPointCountValid(SamplingPoints, 2, 129))
                faults.Add(CurveLimits.PointCountError(2, "Sampling points per axis", 129));
            if (IsComposition && !IsBinaryMixture)
                faults.Add("T-composition and P-composition maps need a mixture of two components.");
            if (IsTComposition && !(fixedPressure > 0))
                faults.Add("Please enter a valid fixed pressure.");
            if (IsPComposition && !(fixedTemperature > 0))
                faults.Add("Please enter a valid fixed temperature.");
            foreach (var fault in faults)
                controller.Messages.Enqueue(new InvalidPhysicalQuantity(fault));
            return faults.Count == 0;
        }

        /// <summary>Bubble and dew curves and the critical point, within the pressure and temperature limits.</summary>
        private bool RunVapourLiquid()
        {
            if (!Wrapper.VapourLiquidEnvelope(minimumPressure, CurvePoints, out var bubbleT, out var bubbleP, out var dewT, out var dewP,
                out criticalT, out criticalP, controller.Messages)) return false;
            firstCurve = Curve(bubbleT, bubbleP);
            secondCurve = Curve(dewT, dewP);
            return true;
        }

        private List<PhaseEnvelopeData> Curve(double[] t, double[] p) => Enumerable.Range(0, t.Length)
            .Where(i => t[i] >= minimumTemperature && t[i] <= maximumTemperature && p[i] <= maximumPressure)
            .Select(i => new PhaseEnvelopeData(controller.UserUnits, t[i], p[i])).ToList();

        /// <summary>
        /// The solid appearance temperature at pressures spread evenly in ln p over the range:
        /// points where the solid forms from a vapour make the sublimation branch, the others the
        /// melting branch.
        /// </summary>
        private bool RunSolidFluid(CancellationToken token)
        {
            var mixture = controller.UserMixture;
            for (int i = 0; i < SolidFluidPoints; i++)
            {
                if (token.IsCancellationRequested) { WasCancelled = true; return false; }
                double p = minimumPressure * Math.Pow(maximumPressure / minimumPressure, (double)i / (SolidFluidPoints - 1));
                if (!Wrapper.FindSolidTransitions(p, out int count, out int[] solids, controller.Messages)) return false;
                if (count == 0) continue;
                string label = Wrapper.GetSolidTransitionInfo(1, out double t);
                if (t < minimumTemperature || t > maximumTemperature) continue;
                string solid = mixture.Items.FirstOrDefault(c => c.DllIndex == solids[0])?.Alias;
                (label.StartsWith("Vapour") ? secondCurve : firstCurve).Add(new PhaseEnvelopeData(controller.UserUnits, t, p, solid));
            }
            return true;
        }

        /// <summary>
        /// A boundary map on a SamplingPoints × SamplingPoints grid, its progress reported each grid
        /// row; a cancelled token stops it.
        /// </summary>
        private bool RunBoundaryMap(CancellationToken token, Action<Progress> progress)
        {
            string[] stages = { "Sampling the phase states", "Locating the phase boundaries" };
            int lastStage = 0, component = 1;
            bool Report(int stage, int current, int total)
            {
                progress?.Invoke(new Progress(stage == lastStage ? ProgressEvent.PhaseImproving : ProgressEvent.PhaseStarted,
                    $"{stages[stage - 1]}: row {current} of {total}", current, total));
                lastStage = stage;
                return !token.IsCancellationRequested;
            }
            if (IsComposition) component = controller.UserMixture.Items[compositionComponentIndex].DllIndex;
            bool ran = IsFullMultiphase
                ? Wrapper.PhaseBoundaryMap(1, 0, minimumTemperature, maximumTemperature, minimumPressure, maximumPressure,
                    SamplingPoints, MaximumPoints, component, Report, out int count, out bool stopped, controller.Messages)
                : IsTComposition
                    ? Wrapper.PhaseBoundaryMap(2, fixedPressure, 0, 1, minimumTemperature, maximumTemperature,
                        SamplingPoints, MaximumPoints, component, Report, out count, out stopped, controller.Messages)
                    : Wrapper.PhaseBoundaryMap(3, fixedTemperature, 0, 1, minimumPressure, maximumPressure,
                        SamplingPoints, MaximumPoints, component, Report, out count, out stopped, controller.Messages);
            WasCancelled = stopped;
            if (!ran) return false;
            for (int index = 1; index <= count; index++)
            {
                string boundaryType = Wrapper.GetPhaseBoundary(index, MaximumPoints, out var z, out var t, out var p);
                boundaries.Add(new PhaseBoundary(index, boundaryType,
                    z.Select((zi, i) => new PhaseBoundaryPoint(controller.UserUnits, zi, t[i], p[i])).ToList()));
            }
            return true;
        }

        private double FromMPa(double value) => Unit.Convert(value, Unit.Megapascals, controller.UserUnits.PressureUnit);
        private double ToMPa(double value) => Unit.Convert(value, controller.UserUnits.PressureUnit, Unit.Megapascals);
        private double FromK(double value) => Unit.Convert(value, Unit.Kelvin, controller.UserUnits.TemperatureUnit);
        private double ToK(double value) => Unit.Convert(value, controller.UserUnits.TemperatureUnit, Unit.Kelvin);

        private void Set<T>(ref T field, T value, [CallerMemberName] string name = null)
        {
            if (EqualityComparer<T>.Default.Equals(field, value)) return;
            field = value;
            OnPropertyChanged(name);
        }

        private void OnPropertyChanged(string name) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
    }
}
