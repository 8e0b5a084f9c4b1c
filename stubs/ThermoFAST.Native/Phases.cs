/*
 * Stand-in for the native calculation DLL: phase calculations on the current feed and their
 * results. The PT flash takes Wilson K-values, Kᵢ = (Pcᵢ/p) exp(5.373 (1 + ωᵢ)(1 − Tcᵢ/T)), times
 * γᵢ from the cubic kᵢⱼ (Tuning.cs), and
 * solves the Rachford–Rice equation for the vapour fraction. A single fluid phase or the pure
 * solids may also be set directly. Results: phase names ("Vapour", "Liquid", "Solid") and flags
 * (1 liquid, 2 vapour, 3 solid); vectors by attribute (1 composition, 3 fugacity in MPa) on a
 * molar (1) or mass (2) basis; scalars by attribute (5 density: mol/dm³ molar, kg/m³ mass; vapour
 * from the ideal gas, liquid (and a pure solid, as its liquid) from the Rackett equation with
 * Yamada–Gunn compressibility, a hydrate from its unit cell (Hydrates.cs); the thermal
 * properties 9-11 and the amount 12 are those of Flash.cs).
 */
using System;
using System.Linq;

namespace ThermoFAST.Dll
{
    /// <summary>
    /// One phase of the last phase calculation (stand-in).
    /// </summary>
    internal sealed class Phase
    {
        /// <summary>"Vapour", "Liquid" or "Solid".</summary>
        public string Name;
        /// <summary>Mole fraction of the feed in this phase.</summary>
        public double Amount;
        /// <summary>Mole fractions of the feed components in this phase.</summary>
        public double[] Composition;
        /// <summary>Fugacities of the feed components (MPa).</summary>
        public double[] Fugacity;
    }

    public static partial class Subroutine
    {
        /// <summary>Gas constant, MPa dm³/(mol K).</summary>
        private const double R = 8.314462618e-3;

        /// <summary>
        /// Flashes the feed: type 1 is the PT flash at pressure p (MPa) and temperature t (K).
        /// phaseCount gives the number of phases found, vapour before liquid.
        /// </summary>
        public static void tf_flash_c(ref int type, ref double p, ref double t, ref int phaseCount, ref int error)
        {
            phaseCount = 0;
            error = type != 1 ? InvalidArgument : CheckState(p, t);
            if (error != 0) return;
            double[] z = State.Weights, k = WilsonK(p, t);
            double beta = VapourFraction(z, k);
            State.Phases.Clear();
            State.Pressure = p;
            State.Temperature = t;
            if (beta > 0)
                AddPhase("Vapour", beta, z.Select((zi, i) => zi * k[i] / (1 + beta * (k[i] - 1))).ToArray(), k, p, 1);
            if (beta < 1)
                AddPhase("Liquid", 1 - beta, z.Select((zi, i) => zi / (1 + beta * (k[i] - 1))).ToArray(), k, p, 0);
            phaseCount = State.Phases.Count;
        }

        /// <summary>
        /// Sets one fluid phase of the feed composition at p (MPa) and t (K): type 1 vapour,
        /// 2 liquid, 0 the phase holding most of the feed at equilibrium.
        /// </summary>
        public static void tf_set_fluid_phase_c(ref double p, ref double t, ref int type, ref int error)
        {
            error = type < 0 || type > 2 ? InvalidArgument : CheckState(p, t);
            if (error != 0) return;
            double[] z = State.Weights, k = WilsonK(p, t);
            bool vapour = type == 1 || (type == 0 && VapourFraction(z, k) >= 0.5);
            State.Phases.Clear();
            State.Pressure = p;
            State.Temperature = t;
            AddPhase(vapour ? "Vapour" : "Liquid", 1, (double[])z.Clone(), k, p, vapour ? 1 : 0);
        }

        /// <summary>
        /// Sets the pure solid of each feed component that may form solids, can freeze and is at or
        /// below its melting point at t (K); count gives their number.
        /// </summary>
        public static void tf_set_solid_phases_c(ref double p, ref double t, ref int count, ref int error)
        {
            count = 0;
            error = CheckState(p, t);
            if (error != 0) return;
            State.Phases.Clear();
            State.Pressure = p;
            State.Temperature = t;
            var k = WilsonK(p, t);
            for (int i = 0; i < State.Feed.Count; i++)
            {
                var component = State.Feed[i];
                if (!component.SolidsAllowed || double.IsNaN(component.Properties[12]) || !(t <= component.Properties[10]) ||
                    State.Weights[i] <= 0) continue;
                var x = new double[State.Feed.Count];
                x[i] = 1;
                // The solid fugacity is that of the pure liquid lowered by the ideal freezing term.
                double fusion = component.Properties[12] / (R * 1000) * (1 / component.Properties[10] - 1 / t);
                AddPhase("Solid", State.Weights[i], x, k.Select(ki => ki * Math.Exp(fusion)).ToArray(), p, 0);
            }
            count = State.Phases.Count;
        }

        /// <summary>Writes text attribute 1, the name, of phase into text.</summary>
        public static void tf_get_phase_string_c(ref int attribute, ref int phase, byte[] text, ref int status)
        {
            status = phase < 1 || phase > State.Phases.Count ? InvalidArgument : attribute != 1 ? UnknownAttribute : 0;
            if (status == 0) WriteText(State.Phases[phase - 1].Name, text);
        }

        /// <summary>Answers (1 yes, 0 no) whether phase is of kind flag: 1 liquid, 2 vapour, 3 solid.</summary>
        public static void tf_get_phase_flag_c(ref int flag, ref int phase, ref int value, ref int status)
        {
            string[] names = { "Liquid", "Vapour", "Solid" };
            status = phase < 1 || phase > State.Phases.Count ? InvalidArgument : flag < 1 || flag > 3 ? UnknownAttribute : 0;
            value = status == 0 && State.Phases[phase - 1].Name == names[flag - 1] ? 1 : 0;
        }

        /// <summary>
        /// Reads vector attribute of phase (1 composition, 3 fugacity in MPa) for the first count
        /// feed components; basis 1 molar, 2 mass (mass fractions for the composition).
        /// </summary>
        public static void tf_get_phase_property_vector_c(ref int attribute, ref int count, ref int phase, ref int basis,
            double[] values, ref int code)
        {
            code = phase < 1 || phase > State.Phases.Count || count < 1 || count > State.Feed.Count ||
                   values.Length < count || basis < 1 || basis > 2 ? InvalidArgument : 0;
            if (code != 0) return;
            var selected = State.Phases[phase - 1];
            double[] result;
            if (attribute == 1)
            {
                result = selected.Composition;
                if (basis == 2)
                {
                    double mass = result.Select((x, i) => x * State.Feed[i].MolarMass).Sum();
                    result = result.Select((x, i) => x * State.Feed[i].MolarMass / mass).ToArray();
                }
            }
            else if (attribute == 3) result = selected.Fugacity;
            else { code = UnknownAttribute; return; }
            Array.Copy(result, values, count);
        }

        /// <summary>
        /// Reads scalar attribute of phase: 5 density (basis 1 mol/dm³, 2 kg/m³); 9 entropy,
        /// 10 enthalpy, 11 internal energy and 12 amount as Flash.cs gives them.
        /// </summary>
        public static void tf_get_phase_property_c(ref int attribute, ref int phase, ref int basis, ref double value, ref int code)
        {
            value = double.NaN;
            code = phase < 1 || phase > State.Phases.Count || basis < 1 || basis > 2 ? InvalidArgument :
                attribute != 5 && (attribute < EntropyAttribute || attribute > AmountAttribute) ? UnknownAttribute : 0;
            if (code != 0) return;
            var selected = State.Phases[phase - 1];
            double[] x = selected.Composition;
            double t = State.Temperature;
            double density, molarMass = x.Select((xi, i) => xi * State.Feed[i].MolarMass).Sum();
            if (attribute != 5)
            {
                value = FlashPhaseProperty(attribute, selected, basis, ref code);
                return;
            }
            if (selected.Name == "Vapour")
                density = State.Pressure / (R * t);
            else if (selected.Name == "Liquid" || selected.Name == "Solid")
                density = 1 / x.Select((xi, i) => xi * RackettVolume(State.Feed[i], t)).Sum();
            else if (selected.Name == "Hydrate")
                density = hydrateProperties[4] / molarMass;
            else { code = UnknownAttribute; return; }
            value = basis == 1 ? density : density * molarMass;
        }

        /// <summary>Checks that the feed is complete and the state is physical.</summary>
        private static int CheckState(double p, double t)
        {
            if (State.Feed.Count == 0 || State.Weights == null ||
                State.Feed.Any(c => double.IsNaN(c.Tc) || double.IsNaN(c.Pc) || double.IsNaN(c.Acentric))) return InvalidFeed;
            return p > 0 && t > 0 && !double.IsInfinity(p) && !double.IsInfinity(t) ? 0 : InvalidArgument;
        }

        private static double[] WilsonK(double p, double t)
        {
            var correction = BipCorrection(t);
            return State.Feed.Select((c, i) => c.Pc / p * Math.Exp(5.373 * (1 + c.Acentric) * (1 - c.Tc / t) + correction[i])).ToArray();
        }

        /// <summary>
        /// Solves Rachford–Rice, Σ zᵢ(Kᵢ − 1)/(1 + β(Kᵢ − 1)) = 0, by bisection; 0 below the
        /// bubble point, 1 above the dew point.
        /// </summary>
        private static double VapourFraction(double[] z, double[] k)
        {
            double F(double beta) => z.Select((zi, i) => zi * (k[i] - 1) / (1 + beta * (k[i] - 1))).Sum();
            if (F(0) <= 0) return 0;
            if (F(1) >= 0) return 1;
            double low = 0, high = 1;
            for (int i = 0; i < 100; i++)
            {
                double middle = (low + high) / 2;
                if (F(middle) > 0) low = middle; else high = middle;
            }
            return (low + high) / 2;
        }

        /// <summary>
        /// Records a phase; fugacities are xᵢ p for the vapour and xᵢ Kᵢ p otherwise (vapourWeight
        /// 1 or 0).
        /// </summary>
        private static void AddPhase(string name, double amount, double[] composition, double[] k, double p, int vapourWeight)
        {
            double sum = composition.Sum();
            var x = composition.Select(xi => xi / sum).ToArray();
            State.Phases.Add(new Phase
            {
                Name = name,
                Amount = amount,
                Composition = x,
                Fugacity = x.Select((xi, i) => xi * p * (vapourWeight == 1 ? 1 : k[i])).ToArray()
            });
        }

        /// <summary>Saturated liquid molar volume (dm³/mol) by Rackett with Yamada–Gunn Z.</summary>
        private static double RackettVolume(FeedComponent c, double t)
        {
            double z = 0.29056 - 0.08775 * c.Acentric;
            double tr = Math.Min(t / c.Tc, 1);
            return R * c.Tc / c.Pc * Math.Pow(z, 1 + Math.Pow(1 - tr, 2.0 / 7));
        }
    }
}
