/*
 * Stand-in for the native calculation DLL: gas hydrates of the current feed and the water activity
 * of a brine. Each hydrate former has its own formation-pressure correlation, ln p (MPa) = A − B/T,
 * fitted to two published points of its three-phase (vapour–water–hydrate) line, and a structure
 * (sI or sII). A mixture of formers, in the proportions of the feed's non-aqueous part, forms at
 * p = a_w⁻ⁿ / Σ yᵢ/pᵢ(T): the water activity a_w set for hydrate calculations (a brine) raises it
 * by the power of the hydration number n; an inhibitor in the water (methanol, ethanol, ethylene
 * glycol) lowers the formation temperature by the Hammerschmidt depression ΔT = K W/(M (100 − W)),
 * K = 1297 K, W its mass percent in the aqueous part. At the formation point the phases are those
 * of the PT flash plus an incipient hydrate: large cages full, small cages shared by the formers
 * that fit them, in proportion to yᵢ/pᵢ(T). Where the hydrate forms (p at or above its formation
 * pressure), the PT flash of the flash specifications holds as much hydrate as the water or the
 * formers allow, and the fluid phases of the rest. The brine's water activity comes from the Davies
 * equation at 25 °C, ln a_w = −φ M_w Σmᵢ.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.Dll
{
    public static partial class Subroutine
    {
        /// <summary>Hydrate formers by name: structure (1 sI, 2 sII), A, B (K), whether it fits the small cages.</summary>
        private static readonly Dictionary<string, (int Structure, double A, double B, bool Small)> hydrateFormers =
            new Dictionary<string, (int, double, double, bool)>
            {
                { "Methane", (1, 29.866, 7897, true) },           // 2.60 MPa at 273.15 K, 10.0 MPa at 286.5 K
                { "Ethane", (1, 38.49, 10720, false) },           // 0.51 MPa at 273.7 K, 3.3 MPa at 287.4 K
                { "Propane", (2, 61.05, 17161, false) },          // 0.172 MPa at 273.2 K, 0.556 MPa at 278.4 K
                { "Isobutane", (2, 57.52, 16310, false) },        // 0.113 MPa at 273.2 K, 0.167 MPa at 275.0 K
                { "Carbon Dioxide", (1, 37.61, 10218, true) },    // 1.32 MPa at 273.7 K, 4.5 MPa at 283.0 K
                { "Nitrogen", (2, 30.30, 7515, true) },           // 16.3 MPa at 273.2 K, 43 MPa at 283.2 K
                { "Hydrogen Sulfide", (1, 30.28, 8921, true) },   // 0.093 MPa at 273.2 K, 2.24 MPa at 302.7 K
            };

        /// <summary>Thermodynamic hydrate inhibitors that dissolve in the water.</summary>
        private static readonly string[] hydrateInhibitors = { "Methanol", "Ethanol", "Ethylene Glycol" };

        /// <summary>Water activity for hydrate calculations (1 for pure water).</summary>
        private static double hydrateWaterActivity = 1;

        /// <summary>Phase position (1-based) of the hydrate of the last hydrate calculation and its properties.</summary>
        private static int hydratePhase;
        private static double[] hydrateProperties;

        /// <summary>Gives the number of phases of the last phase calculation.</summary>
        public static void tf_get_phase_count_c(ref int count)
        {
            count = State.Phases.Count;
        }

        /// <summary>Sets the water activity (0 &lt; a_w ≤ 1) the hydrate calculations take.</summary>
        public static void tf_set_water_activity_c(ref double activity, ref int error)
        {
            error = activity > 0 && activity <= 1 ? 0 : InvalidArgument;
            if (error == 0) hydrateWaterActivity = activity;
        }

        /// <summary>
        /// Finds the hydrate formation temperature of the feed at p (MPa): lower and upper bracket
        /// it (K) and transitions gives the number of boundaries found (1). The phases of the last
        /// calculation become those at the formation point, the hydrate last. A feed without water
        /// or without a hydrate former is refused.
        /// </summary>
        public static void tf_find_hydrate_temperature_c(ref double p, ref double lower, ref double upper, ref int transitions, ref int error)
        {
            lower = upper = double.NaN;
            transitions = 0;
            error = CheckHydrateFeed(p, 300);
            if (error != 0) return;
            double low = 100, high = 400, lnP = Math.Log(p);
            for (int i = 0; i < 60; i++)
            {
                double middle = (low + high) / 2;
                if (Math.Log(HydrateFormationPressure(middle)) < lnP) low = middle; else high = middle;
            }
            double depression = HammerschmidtDepression();
            lower = low - depression;
            upper = high - depression;
            transitions = 1;
            SetHydratePhases(p, (lower + upper) / 2, (low + high) / 2);
        }

        /// <summary>
        /// Finds the hydrate formation pressure p (MPa) of the feed at t (K); the phases of the
        /// last calculation become those at the formation point, the hydrate last.
        /// </summary>
        public static void tf_find_hydrate_pressure_c(ref double t, ref double p, ref int error)
        {
            p = double.NaN;
            error = CheckHydrateFeed(1, t);
            if (error != 0) return;
            double uninhibited = t + HammerschmidtDepression();
            p = HydrateFormationPressure(uninhibited);
            SetHydratePhases(p, t, uninhibited);
        }

        /// <summary>
        /// Reads attribute of phase of the last hydrate calculation: 1 structure (1 sI, 2 sII),
        /// 2 small-cage and 3 large-cage occupancy, 4 hydration number, 5 density (kg/m³); a fluid
        /// phase has a density only.
        /// </summary>
        public static void tf_get_hydrate_property_c(ref int attribute, ref int phase, ref double value, ref int status)
        {
            value = double.NaN;
            status = phase < 1 || phase > State.Phases.Count ? InvalidArgument : attribute < 1 || attribute > 5 ? UnknownAttribute : 0;
            if (status != 0) return;
            if (phase == hydratePhase && State.Phases[phase - 1].Name == "Hydrate")
                value = hydrateProperties[attribute - 1];
            else if (attribute == 5)
            {
                int basis = 2, code = 0;
                tf_get_phase_property_c(ref attribute, ref phase, ref basis, ref value, ref code);
            }
        }

        /// <summary>
        /// Water activity of a brine of count ions, each given by its charge and molality (mol per
        /// kg of water), at 25 °C.
        /// </summary>
        public static void tf_brine_water_activity_c(ref int count, int[] charges, double[] molalities, ref double activity, ref int error)
        {
            activity = double.NaN;
            error = count < 0 || charges.Length < count || molalities.Length < count || molalities.Take(count).Any(m => !(m >= 0)) ? InvalidArgument : 0;
            if (error != 0) return;
            const double a = 0.5091, waterMolarMass = 0.018015;
            double total = molalities.Take(count).Sum();
            double strength = 0.5 * Enumerable.Range(0, count).Sum(i => molalities[i] * charges[i] * charges[i]), root = Math.Sqrt(strength);
            // Davies: ln γᵢ = zᵢ² h(I); the excess Gibbs energy g = 2∫h dI gives the osmotic coefficient.
            double h = -Math.Log(10) * a * (root / (1 + root) - 0.3 * strength);
            double g = -2 * Math.Log(10) * a * (strength - 2 * root + 2 * Math.Log(1 + root) - 0.15 * strength * strength);
            double phi = total > 0 ? 1 - (g - 2 * strength * h) / total : 1;
            activity = Math.Exp(-phi * waterMolarMass * total);
        }

        private static int CheckHydrateFeed(double p, double t)
        {
            int error = CheckState(p, t);
            if (error != 0) return error;
            bool water = State.Feed.Where((c, i) => c.Name == "Water" && State.Weights[i] > 0).Any();
            return water && HydrateGuests().Any() ? 0 : InvalidFeed;
        }

        /// <summary>Whether the feed forms hydrate at p (MPa) and t (K), its formation temperature lowered by the inhibitors.</summary>
        private static bool HydrateForms(double p, double t) => CheckHydrateFeed(p, t) == 0 && p >= HydrateFormationPressure(t + HammerschmidtDepression());

        /// <summary>Feed positions and fractions of the formers in the feed's non-aqueous part.</summary>
        private static List<(int Index, double Fraction)> HydrateGuests()
        {
            var aqueous = State.Feed.Select(c => c.Name == "Water" || hydrateInhibitors.Contains(c.Name)).ToArray();
            double rest = State.Weights.Where((w, i) => !aqueous[i]).Sum();
            return Enumerable.Range(0, State.Feed.Count)
                .Where(i => hydrateFormers.ContainsKey(State.Feed[i].Name) && State.Weights[i] > 0)
                .Select(i => (i, State.Weights[i] / rest)).ToList();
        }

        /// <summary>Formation pressure (MPa) of the feed's formers at t (K), raised by the water activity.</summary>
        private static double HydrateFormationPressure(double t)
        {
            var affinities = HydrateAffinities(t);
            return Math.Pow(hydrateWaterActivity, -HydrateCages(affinities).HydrationNumber) / affinities.Sum(a => a.Value);
        }

        /// <summary>yᵢ/pᵢ(T) of each former present, by feed position.</summary>
        private static Dictionary<int, double> HydrateAffinities(double t) =>
            HydrateGuests().ToDictionary(g => g.Index, g =>
            {
                var former = hydrateFormers[State.Feed[g.Index].Name];
                return g.Fraction / Math.Exp(former.A - former.B / t);
            });

        /// <summary>
        /// The hydrate the affinities make: structure of the strongest former, cage occupancies,
        /// guests per unit cell by feed position, water per cell and hydration number.
        /// </summary>
        private static (int Structure, double Small, double Large, double[] Guests, double Water, double HydrationNumber) HydrateCages(Dictionary<int, double> affinities)
        {
            int structure = hydrateFormers[State.Feed[affinities.OrderByDescending(a => a.Value).First().Key].Name].Structure;
            double water = structure == 1 ? 46 : 136, smallCages = structure == 1 ? 2 : 16, largeCages = structure == 1 ? 6 : 8;
            double all = affinities.Values.Sum();
            var small = affinities.Where(a => hydrateFormers[State.Feed[a.Key].Name].Small).ToList();
            double smallSum = small.Sum(a => a.Value), smallOccupancy = smallSum / all;
            var guests = new double[State.Feed.Count];
            foreach (var a in affinities) guests[a.Key] += largeCages * a.Value / all;
            foreach (var a in small) guests[a.Key] += smallCages * smallOccupancy * a.Value / smallSum;
            return (structure, smallOccupancy, 1, guests, water, water / guests.Sum());
        }

        /// <summary>Hammerschmidt depression (K) of the inhibitors dissolved in the feed's water.</summary>
        private static double HammerschmidtDepression()
        {
            double waterMass = 0, inhibitorMass = 0, inhibitorMoles = 0;
            for (int i = 0; i < State.Feed.Count; i++)
            {
                double mass = State.Weights[i] * State.Feed[i].MolarMass;
                if (State.Feed[i].Name == "Water") waterMass += mass;
                else if (hydrateInhibitors.Contains(State.Feed[i].Name)) { inhibitorMass += mass; inhibitorMoles += State.Weights[i]; }
            }
            if (inhibitorMass == 0) return 0;
            double percent = 100 * inhibitorMass / (waterMass + inhibitorMass);
            return 1297 * percent / (inhibitorMass / inhibitorMoles * (100 - percent));
        }

        /// <summary>
        /// Sets the phases at p (MPa) and t (K): those of the PT flash, then the hydrate formed at
        /// the uninhibited temperature, incipient at the formation point or, where formed, as much
        /// as the water or the formers allow, the fluid phases holding the rest.
        /// </summary>
        private static void SetHydratePhases(double p, double t, double uninhibited, bool formed = false)
        {
            var cages = HydrateCages(HydrateAffinities(uninhibited));
            var composition = (double[])cages.Guests.Clone();
            composition[State.Feed.FindIndex(c => c.Name == "Water")] = cages.Water;
            double[] z = State.Weights;
            double cells = formed ? Enumerable.Range(0, z.Length).Where(i => composition[i] > 0).Min(i => z[i] / composition[i]) : 0;
            double sum = composition.Sum(), amount = cells * sum;
            State.Weights = z.Select((zi, i) => Math.Max(zi - cells * composition[i], 0)).ToArray();
            int type = 1, count = 0, error = 0;
            tf_flash_c(ref type, ref p, ref t, ref count, ref error);
            State.Weights = z;
            foreach (var phase in State.Phases) phase.Amount *= 1 - amount;
            double cellMass = composition.Select((n, i) => n * State.Feed[i].MolarMass).Sum();
            double cell = cages.Structure == 1 ? 1.20e-9 : 1.73e-9;
            State.Phases.Add(new Phase
            {
                Name = "Hydrate",
                Amount = amount,
                Composition = composition.Select(n => n / sum).ToArray(),
                Fugacity = State.Phases.Count > 0 ? State.Phases.Last().Fugacity : new double[State.Feed.Count]
            });
            hydratePhase = State.Phases.Count;
            hydrateProperties = new[] { cages.Structure, cages.Small, cages.Large, cages.HydrationNumber,
                cellMass / 6.02214076e23 / 1000 / (cell * cell * cell) };
        }
    }
}
