/*
 * Stand-in for the native calculation DLL: solid formation in the current feed. A component may
 * freeze when the feed allows it solids and its melting point Tm and enthalpy of fusion ΔHfus are
 * known. Its pure solid is in equilibrium with a fluid whose liquid mole fraction of the component
 * reaches its solubility x = exp(−ΔHfus/R (1/T − 1/Tm))/γ², the liquid composition coming from the
 * Wilson K-values and Rachford–Rice of the PT flash (for a vapour, zᵢ/Kᵢ, so that the solid's
 * fugacity x Kᵢ p is met). γ is the kᵢⱼ factor of Tuning.cs (for a cubic model, the SFE vector
 * where the feed allows solids): it raises the solute's fugacity in the liquid and, taken as the
 * vapour's fugacity coefficient too, in the vapour, so a larger kᵢⱼ (weaker unlike attraction)
 * lowers the solubility and raises the freeze-out temperature in either fluid. On cooling at a
 * pressure, the first temperature at which a component meets its solubility is the solid
 * appearance temperature; its transition is named after the Baker–May pathway of the fluid it
 * leaves ("Liquid to SLE" …).
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.Dll
{
    /// <summary>
    /// One solid transition found by the last search (stand-in).
    /// </summary>
    internal sealed class SolidTransition
    {
        public double Temperature;
        public string Label;
        public double[] Liquid, Vapour;
    }

    public static partial class Subroutine
    {
        /// <summary>Transitions found by the last tf_find_solid_transitions_c call.</summary>
        private static readonly List<SolidTransition> solidTransitions = new List<SolidTransition>();

        /// <summary>
        /// Finds the solid transitions of the feed on cooling at pressure (MPa): count gives their
        /// number and solidIds the 1-based feed position of the component whose solid appears in
        /// each. A feed without a component that may freeze is refused.
        /// </summary>
        public static void tf_find_solid_transitions_c(ref double pressure, ref int count, int[] solidIds, ref int error)
        {
            count = 0;
            solidTransitions.Clear();
            error = CheckState(pressure, 1);
            if (error != 0) return;
            var freezing = Enumerable.Range(0, State.Feed.Count).Where(i => MayFreeze(i) && State.Weights[i] > 0).ToList();
            if (freezing.Count == 0) { error = InvalidFeed; return; }
            double p = pressure;
            // Largest saturation ratio of a freezing component at t; a solid appears where it reaches 1.
            double Excess(double t, out int solid)
            {
                var x = FlashLiquidComposition(p, t, out _);
                solid = freezing.OrderByDescending(i => x[i] / SolidSolubility(i, t)).First();
                return x[solid] / SolidSolubility(solid, t) - 1;
            }
            double high = freezing.Max(i => State.Feed[i].Properties[10]) + 1, low = high;
            do low -= 1; while (low > 2 && Excess(low, out _) < 0);
            if (low <= 2) return;
            high = low + 1;
            for (int i = 0; i < 60; i++)
            {
                double middle = (low + high) / 2;
                if (Excess(middle, out _) < 0) high = middle; else low = middle;
            }
            Excess(low, out int component);
            var liquid = FlashLiquidComposition(p, high, out double beta);
            int present = State.Weights.Count(w => w > 0);
            string label = beta <= 0 ? (present == 1 ? "Liquid to Solid" : "Liquid to SLE")
                : beta >= 1 ? (present == 1 ? "Vapour to Solid" : "Vapour to SVE")
                : present >= 3 ? "VLE to SLVE" : "VLE to SVE";
            var k = WilsonK(p, high);
            solidTransitions.Add(new SolidTransition
            {
                Temperature = (low + high) / 2,
                Label = label,
                Liquid = beta < 1 ? NormalisedFractions(liquid) : null,
                Vapour = beta > 0 ? NormalisedFractions(liquid.Select((xi, i) => xi * k[i]).ToArray()) : null
            });
            solidIds[0] = component + 1;
            count = solidTransitions.Count;
        }

        /// <summary>
        /// Reads transition index (1-based) of the last search: its temperature (K), the liquid (x)
        /// and vapour (y) mole fractions of the fluid it leaves for the first feed components (NaN
        /// where that phase is absent), its label "&lt;old&gt; to &lt;new&gt;" and its literature
        /// references (none in the stand-in).
        /// </summary>
        public static void tf_get_solid_transition_info_c(ref int index, ref double temperature, double[] x, double[] y,
            byte[] label, byte[] references, ref int error)
        {
            error = index < 1 || index > solidTransitions.Count ? InvalidArgument : 0;
            if (error != 0) return;
            var transition = solidTransitions[index - 1];
            temperature = transition.Temperature;
            for (int i = 0; i < Math.Min(x.Length, State.Feed.Count); i++) x[i] = transition.Liquid?[i] ?? double.NaN;
            for (int i = 0; i < Math.Min(y.Length, State.Feed.Count); i++) y[i] = transition.Vapour?[i] ?? double.NaN;
            WriteText(transition.Label, label);
            WriteText("", references);
        }

        /// <summary>
        /// Solubility of the component at feed position component (1-based) at pressure (MPa) and
        /// temperature (K): the mole (z) and mass (w) fraction of it in the rest of the feed in
        /// equilibrium with its pure solid; 1 at or above its melting point. solidIds[0] receives
        /// the component's position. A component that may not freeze is refused.
        /// </summary>
        public static void tf_solubility_c(ref int component, ref double pressure, ref double temperature, ref double z,
            ref double w, int[] solidIds, ref int error)
        {
            z = w = double.NaN;
            error = CheckState(pressure, temperature);
            if (error == 0 && (component < 1 || component > State.Feed.Count)) error = UnknownComponent;
            if (error == 0 && !MayFreeze(component - 1)) error = InvalidFeed;
            if (error != 0) return;
            int solute = component - 1;
            // The solvent is the rest of the feed; K-values and γ are taken at its composition. In
            // a vapour solvent the solid's fugacity x K p sets the solute's vapour fraction.
            var solvent = State.Weights.Select((weight, i) => i == solute ? 0 : weight).ToArray();
            double solventMass = solvent.Select((s, i) => s * State.Feed[i].MolarMass).Sum(), solventMoles = solvent.Sum();
            var feed = State.Weights;
            if (solventMoles > 0) State.Weights = NormalisedFractions(solvent);
            double solubility = Math.Min(1, SolidSolubility(solute, temperature));
            var k = WilsonK(pressure, temperature);
            bool vapour = solventMoles > 0 && VapourFraction(State.Weights, k) >= 0.5;
            State.Weights = feed;
            z = vapour ? Math.Min(1, solubility * k[solute]) : solubility;
            double soluteMass = z * State.Feed[solute].MolarMass;
            w = soluteMass / (soluteMass + (solventMoles > 0 ? (1 - z) * solventMass / solventMoles : 0));
            solidIds[0] = component;
        }

        private static bool MayFreeze(int i) =>
            State.Feed[i].SolidsAllowed && !double.IsNaN(State.Feed[i].Properties[10]) && !double.IsNaN(State.Feed[i].Properties[12]);

        /// <summary>
        /// Solubility (mole fraction) of feed component i at t (K) in a liquid of the feed's
        /// composition: the ideal solubility, below Tm over γᵢ² (ln γᵢ from the fluid model's kᵢⱼ).
        /// </summary>
        private static double SolidSolubility(int i, double t) =>
            Math.Exp(-State.Feed[i].Properties[12] / (R * 1000) * (1 / t - 1 / State.Feed[i].Properties[10])
                - (t < State.Feed[i].Properties[10] ? 2 * BipCorrection(t)[i] : 0));

        /// <summary>Unnormalised Rachford–Rice liquid composition zᵢ/(1 + β(Kᵢ − 1)) at p and t.</summary>
        private static double[] FlashLiquidComposition(double p, double t, out double beta)
        {
            var k = WilsonK(p, t);
            double b = beta = VapourFraction(State.Weights, k);
            return State.Weights.Select((zi, i) => zi / (1 + b * (k[i] - 1))).ToArray();
        }

        private static double[] NormalisedFractions(double[] values)
        {
            double sum = values.Sum();
            return values.Select(v => v / sum).ToArray();
        }
    }
}
