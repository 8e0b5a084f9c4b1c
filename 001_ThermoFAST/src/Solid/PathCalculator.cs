/*
 * What the curves along the solid calculator's p–T path share. Run, on a worker thread, checks the
 * path, loads the user mixture into the calculation DLL and calculates point after point, holding
 * the DLL throughout; it reports each point to the busy window and stops after the current point
 * when the token is cancelled, keeping the points done. A failing point queues the DLL's message
 * and leaves no output. UpdateOutputData, on the UI thread, fills the calculator's tables from the
 * results in the user's units and sets OutputValid; UpdateUnits fills them again.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using ThermoFAST.Physical;

namespace ThermoFAST.Solid
{
    /// <summary>
    /// A calculation repeated at each point of the solid calculator's path, giving one result
    /// (in MPa, K and SI) per point.
    /// </summary>
    public abstract class PathCalculator<TResult> : INotifyPropertyChanged where TResult : class
    {
        private readonly int minimumPoints;
        private readonly bool needsSolidFormer;
        private bool outputValid;
        private List<(double Pressure, double Temperature, TResult Result)> results;

        /// <summary>The controller whose mixture, units, messages and solid calculator's path are used.</summary>
        protected readonly TFCalculator controller;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Makes the calculator of a controller; a run needs a path of at least minimumPoints
        /// points and, where needsSolidFormer, a component that can freeze.
        /// </summary>
        protected PathCalculator(TFCalculator controller, int minimumPoints, bool needsSolidFormer)
        {
            this.controller = controller;
            this.minimumPoints = minimumPoints;
            this.needsSolidFormer = needsSolidFormer;
        }

        /// <summary>Whether the tables hold the results of the present inputs.</summary>
        public bool OutputValid
        {
            get => outputValid;
            set
            {
                outputValid = value;
                OnPropertyChanged(nameof(OutputValid));
            }
        }

        /// <summary>Whether the last run stopped early because it was cancelled.</summary>
        public bool WasCancelled { get; private set; }

        /// <summary>
        /// Calculates every point of the path; progress receives each point as it starts.
        /// </summary>
        public void Run(CancellationToken token, Action<CalculationProgress> progress)
        {
            WasCancelled = false;
            results = null;
            var path = controller.SolidCalculator;
            if (!path.IsSolidFormationPathValid(minimumPoints, needsSolidFormer)) return;
            var points = path.SolidFormationPath();
            var done = new List<(double, double, TResult)>();
            using (DllOperation.Enter())
            {
                if (!controller.TrySetDllUserFeed() || !Prepare()) return;
                foreach (var (p, t) in points)
                {
                    if (token.IsCancellationRequested) { WasCancelled = true; break; }
                    progress?.Invoke(new CalculationProgress($"Point {done.Count + 1} of {points.Count}", done.Count + 1, points.Count));
                    var result = Calculate(p, t);
                    if (result == null) return;
                    done.Add((p, t, result));
                }
            }
            results = done;
        }

        /// <summary>Fills the tables from the last run and sets OutputValid; UI thread.</summary>
        public void UpdateOutputData()
        {
            if (results?.Count > 0) Fill(results, controller.UserUnits);
            OutputValid = results?.Count > 0;
        }

        /// <summary>Fills the tables again in the given units.</summary>
        public void UpdateUnits(UnitSet units)
        {
            if (OutputValid) Fill(results, units);
        }

        /// <summary>Forgets the results and empties the tables.</summary>
        public void ClearOutputs()
        {
            results = null;
            Clear();
            OutputValid = false;
        }

        /// <summary>Checks and takes the calculator's own inputs, with the feed loaded; false stops the run.</summary>
        protected virtual bool Prepare() => true;

        /// <summary>The result at p (MPa) and t (K), with the feed loaded; null when the DLL fails.</summary>
        protected abstract TResult Calculate(double p, double t);

        /// <summary>Fills the tables from the results, in the given units.</summary>
        protected abstract void Fill(IList<(double Pressure, double Temperature, TResult Result)> results, UnitSet units);

        /// <summary>Empties the tables.</summary>
        protected abstract void Clear();

        /// <summary>Raises PropertyChanged for the named property.</summary>
        protected void OnPropertyChanged(string name) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));

        /// <summary>A pressure (MPa) in the user's unit.</summary>
        protected static double UserPressure(double p, UnitSet units) => Unit.Convert(p, Unit.Megapascals, units.PressureUnit);

        /// <summary>A temperature (K) in the user's unit.</summary>
        protected static double UserTemperature(double t, UnitSet units) => Unit.Convert(t, Unit.Kelvin, units.TemperatureUnit);
    }
}
