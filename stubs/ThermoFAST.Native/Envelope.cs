/*
 * Stand-in for the native calculation DLL: phase envelopes of the current feed and maps of its
 * phase boundaries.
 * Vapour–liquid envelope: the K-values of Wilson, ln Kᵢ = ln(Pcᵢ/p) + 5.373 (1 + ωᵢ)(1 − Tcᵢ/T),
 * are made to converge at the pseudo-critical pressure pc = Σ zᵢ Pcᵢ (Kay's rule) by the power
 * θ = 1 − (p/pc)^0.7 (as in the convergence-pressure form of Whitson and Torp), Kᵢ' = Kᵢ^θ. A pure
 * component keeps its Wilson vapour pressure curve; for a mixture the bubble (Σ zᵢKᵢ' = 1) and dew
 * (Σ zᵢ/Kᵢ' = 1) temperatures are found at pressures spread evenly in ln p up to pc, where both
 * curves meet at the critical point: pc and the temperature at which Σ zᵢ ln Kᵢ(pc, T) = 0.
 * Boundary maps: the phase state of the feed on a grid of points in the p–T plane, or of a binary
 * feed in the z–T or z–p plane, from a flash at each point: the fluid phases of the PT flash (one
 * fluid above the critical point is supercritical), the pure solids whose ideal solubility the
 * fluid exceeds, and a hydrate where the pressure exceeds its formation pressure (Solids.cs and
 * Hydrates.cs). Between neighbouring grid points of different states the boundary is found by
 * bisection; its points are chained into lines of at most a given number of points. A progress
 * callback hears of each grid row and may stop the map.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.Dll
{
    /// <summary>
    /// Progress of a long calculation (stand-in for the DLL's callback): stage 1 sampling the grid,
    /// 2 locating the boundaries; current of total rows done. Nonzero stops the calculation.
    /// </summary>
    public delegate int ProgressCallback(ref int stage, ref int current, ref int total);

    public static partial class Subroutine
    {
        /// <summary>Status: the progress callback stopped the calculation.</summary>
        public const int Stopped = 5;

        /// <summary>Boundaries of the last map: type ("L-S1") and points (z, T K, p MPa).</summary>
        private static readonly List<(string Type, List<double[]> Points)> boundaries = new List<(string, List<double[]>)>();

        /// <summary>
        /// Traces the vapour–liquid envelope of the feed from pmin (MPa) to its critical point:
        /// points bubble and dew points each, at the same pressures, the last being the critical
        /// point (tc K, pc MPa). A curve point not found is NaN.
        /// </summary>
        public static void tf_vle_envelope_c(ref double pmin, ref int points, double[] bubbleT, double[] bubbleP,
            double[] dewT, double[] dewP, ref double tc, ref double pc, ref int error)
        {
            error = CheckState(pmin, 300);
            int n = points;
            if (error == 0 && (n < 2 || new[] { bubbleT, bubbleP, dewT, dewP }.Any(a => a.Length < n))) error = InvalidArgument;
            if (error != 0) return;
            double[] z = State.Weights;
            if (!CriticalPoint(z, out tc, out pc) || pmin >= pc) { error = InvalidArgument; return; }
            double critical = pc;
            for (int i = 0; i < points - 1; i++)
            {
                double p = pmin * Math.Pow(critical / pmin, (double)i / (points - 1)), theta = 1 - Math.Pow(p / critical, 0.7);
                double[] lnK(double t) => WilsonK(p, t).Select(k => theta * Math.Log(k)).ToArray();
                bubbleP[i] = dewP[i] = p;
                bubbleT[i] = Bisect(t => lnK(t).Select((x, j) => z[j] * Math.Exp(x)).Sum() - 1, MinT, MaxT, out double tb) ? tb : double.NaN;
                dewT[i] = Bisect(t => 1 - lnK(t).Select((x, j) => z[j] * Math.Exp(-x)).Sum(), MinT, MaxT, out double td) ? td : double.NaN;
            }
            bubbleT[points - 1] = dewT[points - 1] = tc;
            bubbleP[points - 1] = dewP[points - 1] = pc;
        }

        /// <summary>
        /// Maps the phase boundaries of the feed on a sampling × sampling grid: type 1 the p–T
        /// plane (x T, y p), 2 z–T at fixed pressure, 3 z–p at fixed temperature, z being the mole
        /// fraction of feed component (1-based) of a binary feed, from 0 to 1. x and y run from
        /// their minimum to maximum (K, MPa). count gives the number of boundaries, each of at
        /// most maxPoints points, which tf_get_boundary_c reads. The feed's composition is kept.
        /// </summary>
        public static void tf_phase_boundary_map_c(ref int type, ref double fixedValue, ref double xmin, ref double xmax,
            ref double ymin, ref double ymax, ref int sampling, ref int maxPoints, ref int component, ProgressCallback progress,
            ref int count, ref int error)
        {
            count = 0;
            boundaries.Clear();
            bool composition = type == 2 || type == 3;
            error = type < 1 || type > 3 || sampling < 2 || maxPoints < 1 || !(xmin < xmax) || !(ymin < ymax) ? InvalidArgument :
                CheckState(type == 1 ? ymin : type == 2 ? fixedValue : ymin, type == 1 ? xmin : type == 2 ? ymin : fixedValue);
            if (error == 0 && composition && (State.Feed.Count != 2 || component < 1 || component > 2)) error = InvalidFeed;
            if (error != 0) return;
            double[] feed = State.Weights;
            int n = sampling, kind = type, index = component - 1;
            double fixedPT = fixedValue, x0 = composition ? 0 : xmin, x1 = composition ? 1 : xmax, y0 = ymin, y1 = ymax;
            // The state at fractions (u, v) of the x and y ranges.
            string StateAt(double u, double v, out double[] point)
            {
                double x = x0 + (x1 - x0) * u, y = y0 + (y1 - y0) * v;
                if (composition) State.Weights = index == 0 ? new[] { x, 1 - x } : new[] { 1 - x, x };
                point = kind == 1 ? new[] { double.NaN, x, y } : kind == 2 ? new[] { x, y, fixedPT } : new[] { x, fixedPT, y };
                return PhaseState(point[2], point[1]);
            }
            try
            {
                var states = new string[n, n];
                int stage = 1, total = n;
                for (int j = 0; j < n; j++)
                {
                    for (int i = 0; i < n; i++) states[i, j] = StateAt((double)i / (n - 1), (double)j / (n - 1), out _);
                    int done = j + 1;
                    if (progress != null && progress(ref stage, ref done, ref total) != 0) { error = Stopped; return; }
                }
                // Crossings by type: the point and its place (u, v) on the grid.
                var found = new Dictionary<string, List<(double[] Point, double U, double V)>>();
                stage = 2;
                for (int j = 0; j < n; j++)
                {
                    for (int i = 0; i < n; i++)
                        foreach (var (di, dj) in new[] { (1, 0), (0, 1) })
                        {
                            if (i + di >= n || j + dj >= n || states[i, j] == states[i + di, j + dj]) continue;
                            double low = 0, high = 1;
                            string lowState = states[i, j], highState = states[i + di, j + dj];
                            for (int step = 0; step < 8; step++)
                            {
                                double middle = (low + high) / 2;
                                string state = StateAt((i + di * middle) / (n - 1), (j + dj * middle) / (n - 1), out _);
                                if (state == lowState) low = middle; else { high = middle; highState = state; }
                            }
                            double s = (low + high) / 2, u = (i + di * s) / (n - 1), v = (j + dj * s) / (n - 1);
                            StateAt(u, v, out double[] point);
                            string key = found.ContainsKey(lowState + "-" + highState) ? lowState + "-" + highState : highState + "-" + lowState;
                            if (!found.TryGetValue(key, out var list)) found[key] = list = new List<(double[], double, double)>();
                            list.Add((point, u, v));
                        }
                    int done = j + 1;
                    if (progress != null && progress(ref stage, ref done, ref total) != 0) { error = Stopped; return; }
                }
                foreach (var pair in found) ChainBoundary(pair.Key, pair.Value, 2.5 / (n - 1), maxPoints);
                count = boundaries.Count;
            }
            finally
            {
                State.Weights = feed;
            }
        }

        /// <summary>
        /// Reads boundary index (1-based) of the last map: its type (the states on its two sides
        /// joined by '-') and count points, z (NaN on a p–T map), T (K) and p (MPa).
        /// </summary>
        public static void tf_get_boundary_c(ref int index, byte[] type, ref int count, double[] z, double[] t, double[] p, ref int error)
        {
            error = index < 1 || index > boundaries.Count ? InvalidArgument : 0;
            if (error != 0) return;
            var boundary = boundaries[index - 1];
            if (new[] { z, t, p }.Any(a => a.Length < boundary.Points.Count)) { error = InvalidArgument; return; }
            WriteText(boundary.Type, type);
            count = boundary.Points.Count;
            for (int i = 0; i < count; i++) { z[i] = boundary.Points[i][0]; t[i] = boundary.Points[i][1]; p[i] = boundary.Points[i][2]; }
        }

        /// <summary>
        /// Critical point of composition z: the pressure by Kay's rule (MPa) and the temperature
        /// (K) where the K-values converge there.
        /// </summary>
        private static bool CriticalPoint(double[] z, out double tc, out double pc)
        {
            double critical = pc = z.Select((zi, i) => zi * State.Feed[i].Pc).Sum();
            return Bisect(t => WilsonK(critical, t).Select((k, i) => z[i] * Math.Log(k)).Sum(), MinT, MaxT, out tc);
        }

        /// <summary>
        /// The phase state at p (MPa) and t (K): its phases joined by '+', hydrates (HS1, HS2 by
        /// structure) and solids (S and the feed position) first, then liquid (L) and vapour (V),
        /// or one supercritical fluid (SCF). Leaves the PT flash's phases as the last calculation.
        /// </summary>
        private static string PhaseState(double p, double t)
        {
            var labels = new List<string>();
            double[] z = State.Weights;
            if (State.Feed.Where((c, i) => c.Name == "Water" && z[i] > 0).Any() && HydrateGuests().Any())
            {
                double uninhibited = t + HammerschmidtDepression();
                if (p >= HydrateFormationPressure(uninhibited))
                    labels.Add("HS" + HydrateCages(HydrateAffinities(uninhibited)).Structure);
            }
            var liquid = FlashLiquidComposition(p, t, out _);
            for (int i = 0; i < z.Length; i++)
                if (MayFreeze(i) && z[i] > 0 && liquid[i] >= SolidSolubility(i, t)) labels.Add("S" + (i + 1));
            FlashPT(p, t);
            if (State.Phases.Count == 1 && CriticalPoint(z, out double tc, out double pc) && t > tc && p > pc)
                labels.Add("SCF");
            else
            {
                if (State.Phases.Any(phase => phase.Name == "Liquid")) labels.Add("L");
                if (State.Phases.Any(phase => phase.Name == "Vapour")) labels.Add("V");
            }
            return string.Join("+", labels);
        }

        /// <summary>
        /// Chains the crossings of one type into lines: from the crossing with the least u, each
        /// next the nearest left (in grid fractions), a new line where that is farther than gap;
        /// each line is thinned evenly to at most maxPoints points.
        /// </summary>
        private static void ChainBoundary(string type, List<(double[] Point, double U, double V)> crossings, double gap, int maxPoints)
        {
            var left = crossings.OrderBy(c => c.U).ThenBy(c => c.V).ToList();
            while (left.Count > 0)
            {
                var line = new List<(double[] Point, double U, double V)> { left[0] };
                left.RemoveAt(0);
                while (left.Count > 0)
                {
                    var last = line[line.Count - 1];
                    var next = left.OrderBy(c => Math.Pow(c.U - last.U, 2) + Math.Pow(c.V - last.V, 2)).First();
                    if (Math.Sqrt(Math.Pow(next.U - last.U, 2) + Math.Pow(next.V - last.V, 2)) > gap) break;
                    line.Add(next);
                    left.Remove(next);
                }
                int kept = Math.Min(maxPoints, line.Count);
                var points = Enumerable.Range(0, kept)
                    .Select(k => line[kept == 1 ? 0 : (int)Math.Round((double)k * (line.Count - 1) / (kept - 1))].Point).ToList();
                boundaries.Add((type, points));
            }
        }
    }
}
