/*
 * Stand-in for the native calculation DLL: the flashes of every specification, bubble and dew
 * points, and the thermal properties of the phases they leave. Types are numbered as the
 * library's Enum.FlashType: 1 PT, 2 bubble T, 3 dew T, 4 bubble p, 5 dew p, 6 PH, 7 TD, 8 PS,
 * 9 UD, 10 PQ, 11 TQ. With Wilson K-values the bubble pressure is Σ zᵢ psatᵢ and the dew pressure
 * 1 / Σ (zᵢ / psatᵢ), where psatᵢ = Kᵢ p; the bubble and dew temperatures solve Σ zᵢ Kᵢ = 1 and
 * Σ zᵢ / Kᵢ = 1. Every other specification is met by bisection over PT flashes, in ln T
 * (20-2000 K) or ln p (1e-7-1e4 MPa). Thermal properties (J/mol, J/(mol K), 298.15 K and
 * 0.101325 MPa ideal-gas reference): the vapour is an ideal gas, hᵢ = ∫cpᵢ dT and
 * sᵢ = ∫cpᵢ/T dT − R ln(yᵢ p/p₀); the liquid is an ideal solution below it by the vaporisation
 * enthalpy ΔHᵢ = 5.373 (1 + ωᵢ) R Tcᵢ that the Wilson vapour pressure implies, with
 * sᵢ = ∫cpᵢ/T dT − R ln(xᵢ psatᵢ/p₀) − ΔHᵢ/T, so that the two agree at equilibrium. The internal
 * energy is h − pv. A pure solid lies below its liquid by ΔHfus in enthalpy and ΔHfus/Tm in entropy;
 * a hydrate, which the PT flash holds where it forms (Hydrates.cs), has none of these properties.
 */
using System;
using System.Linq;

namespace ThermoFAST.Dll
{
    public static partial class Subroutine
    {
        /// <summary>Reference temperature (K) and pressure (MPa) of the thermal properties.</summary>
        private const double ReferenceT = 298.15, ReferenceP = 0.101325;

        /// <summary>Scalar phase attributes (tf_get_phase_property_c) beside density 5.</summary>
        internal const int EntropyAttribute = 9, EnthalpyAttribute = 10, InternalEnergyAttribute = 11, AmountAttribute = 12;

        /// <summary>Ranges searched for a temperature (K) and a pressure (MPa).</summary>
        private const double MinT = 20, MaxT = 2000, MinP = 1e-7, MaxP = 1e4;

        /// <summary>
        /// Flashes the feed to a specification and sets the phases found. p (MPa) and t (K) are
        /// inputs or outputs by type; specification is the vapour fraction for PQ and TQ (basis 1
        /// molar, 2 mass), the enthalpy (J/mol) for PH, the entropy (J/(mol K)) for PS, the
        /// density (mol/dm³) for TD and the internal energy (J/mol) for UD, whose density is
        /// given in density. At bubble and dew points the incipient phase is set with amount zero;
        /// the PT flash holds a hydrate where the feed forms one.
        /// </summary>
        public static void tf_flash_spec_c(ref int type, ref double p, ref double t, ref double specification,
            ref double density, ref int basis, ref int phaseCount, ref int error)
        {
            phaseCount = 0;
            bool pressureGiven = type == 1 || type == 2 || type == 3 || type == 6 || type == 8 || type == 10;
            bool temperatureGiven = type == 1 || type == 4 || type == 5 || type == 7 || type == 11;
            error = type < 1 || type > 11 || basis < 1 || basis > 2 ? InvalidArgument :
                CheckState(pressureGiven ? p : 1, temperatureGiven ? t : 300);
            if (error != 0) return;
            double[] z = State.Weights;
            double spec = specification, rho = density;
            int qualityBasis = basis, kind = type;
            double pressure = p, temperature = t;
            bool solved = true;
            switch (type)
            {
                case 2: case 3:
                    solved = Bisect(x => BubbleDewSum(z, pressure, x, kind == 3), MinT, MaxT, out temperature);
                    break;
                case 4: case 5:
                    double[] saturation = WilsonK(1, temperature);
                    pressure = type == 4 ? z.Select((zi, i) => zi * saturation[i]).Sum() : 1 / z.Select((zi, i) => zi / saturation[i]).Sum();
                    break;
                case 6: case 8:
                    solved = Bisect(x => MixtureProperty(pressure, x, kind == 6 ? EnthalpyAttribute : EntropyAttribute) - spec, MinT, MaxT, out temperature);
                    break;
                case 7:
                    solved = Bisect(x => MixtureDensity(x, temperature) - spec, MinP, MaxP, out pressure);
                    break;
                case 9:
                    solved = Bisect(x => InternalEnergyAtDensity(x, rho) - spec, MinT, MaxT, out temperature) &&
                        Bisect(x => MixtureDensity(x, temperature) - rho, MinP, MaxP, out pressure);
                    break;
                case 10:
                    solved = Bisect(x => Quality(pressure, x, qualityBasis) - spec, MinT, MaxT, out temperature);
                    break;
                case 11:
                    solved = Bisect(x => spec - Quality(x, temperature, qualityBasis), MinP, MaxP, out pressure);
                    break;
            }
            if (!solved || CheckState(pressure, temperature) != 0) { error = InvalidArgument; return; }
            p = pressure;
            t = temperature;
            if (type >= 2 && type <= 5)
                SetSaturationPhases(z, p, t, type == 3 || type == 5);
            else if (type == 1 && HydrateForms(p, t))
                SetHydratePhases(p, t, t + HammerschmidtDepression(), true);
            else
            {
                int pt = 1;
                tf_flash_c(ref pt, ref p, ref t, ref phaseCount, ref error);
            }
            phaseCount = State.Phases.Count;
        }

        /// <summary>
        /// Finds the bubble pressure (MPa) of the feed at t (K); lower and upper bracket it (here
        /// both the pressure itself). initial is kept for the DLL's starting values.
        /// </summary>
        public static void tf_find_bubble_p_c(ref double t, ref double lower, ref double upper, int[] initial, ref int ierr)
        {
            FindSaturationPressure(4, t, ref lower, ref upper, ref ierr);
        }

        /// <summary>
        /// Finds the dew pressure (MPa) of the feed at t (K), as tf_find_bubble_p_c.
        /// </summary>
        public static void tf_find_dew_p_c(ref double t, ref double lower, ref double upper, int[] initial, ref int ierr)
        {
            FindSaturationPressure(5, t, ref lower, ref upper, ref ierr);
        }

        private static void FindSaturationPressure(int type, double t, ref double lower, ref double upper, ref int ierr)
        {
            double p = double.NaN, none = 0, density = 0;
            int basis = 1, count = 0;
            tf_flash_spec_c(ref type, ref p, ref t, ref none, ref density, ref basis, ref count, ref ierr);
            lower = upper = ierr == 0 ? p : double.NaN;
        }

        /// <summary>
        /// Scalar attribute 9 entropy, 10 enthalpy or 11 internal energy of a fluid phase (basis 1
        /// J/mol or J/(mol K), 2 J/kg or J/(kg K)), or 12 the share of the feed in a phase (basis
        /// 1 moles, 2 mass).
        /// </summary>
        private static double FlashPhaseProperty(int attribute, Phase phase, int basis, ref int code)
        {
            double MolarMass(Phase p) => p.Composition.Select((xi, i) => xi * State.Feed[i].MolarMass).Sum();
            if (attribute == AmountAttribute)
                return basis == 1 ? phase.Amount : phase.Amount * MolarMass(phase) / State.Phases.Sum(p => p.Amount * MolarMass(p));
            double value = ThermalProperty(attribute, phase);
            if (double.IsNaN(value) && phase.Name != "Hydrate") code = UnknownAttribute;
            return basis == 1 ? value : value * 1000 / MolarMass(phase);
        }

        /// <summary>
        /// Enthalpy, entropy or internal energy (by attribute) of a phase of the last calculation,
        /// per mole; a pure solid lies below its liquid by the enthalpy of fusion (and its entropy
        /// by ΔHfus/Tm).
        /// </summary>
        internal static double ThermalProperty(int attribute, Phase phase)
        {
            double p = State.Pressure, t = State.Temperature, gas = R * 1000;
            double[] x = phase.Composition, k = WilsonK(p, t);
            bool vapour = phase.Name == "Vapour", solid = phase.Name == "Solid";
            if (!vapour && !solid && phase.Name != "Liquid") return double.NaN;
            double h = 0, s = 0;
            for (int i = 0; i < x.Length; i++)
            {
                if (x[i] <= 0) continue;
                var c = State.Feed[i];
                double vaporisation = vapour ? 0 : 5.373 * (1 + c.Acentric) * gas * c.Tc, fusion = solid ? c.Properties[12] : 0;
                h += x[i] * (IdealIntegral(c, t, false) - vaporisation - fusion);
                s += x[i] * (IdealIntegral(c, t, true) - gas * Math.Log(x[i] * p * (vapour ? 1 : k[i]) / ReferenceP) - vaporisation / t
                    - (solid ? fusion / c.Properties[10] : 0));
            }
            double pv = vapour ? gas * t : 1000 * p * x.Select((xi, i) => xi * RackettVolume(State.Feed[i], t)).Sum();
            return attribute == EnthalpyAttribute ? h : attribute == EntropyAttribute ? s : h - pv;
        }

        /// <summary>∫cp dT, or ∫cp/T dT when overT, from the reference temperature to t.</summary>
        private static double IdealIntegral(FeedComponent c, double t, bool overT)
        {
            double[] a = c.Vectors[1];
            double sum = overT ? a[0] * Math.Log(t / ReferenceT) : 0;
            for (int n = overT ? 1 : 0; n < a.Length; n++)
            {
                int power = overT ? n : n + 1;
                sum += a[n] * (Math.Pow(t, power) - Math.Pow(ReferenceT, power)) / power;
            }
            return sum;
        }

        /// <summary>Σ zᵢKᵢ − 1 (bubble) or 1 − Σ zᵢ/Kᵢ (dew), both rising with t.</summary>
        private static double BubbleDewSum(double[] z, double p, double t, bool dew)
        {
            double[] k = WilsonK(p, t);
            return dew ? 1 - z.Select((zi, i) => zi / k[i]).Sum() : z.Select((zi, i) => zi * k[i]).Sum() - 1;
        }

        /// <summary>Sets the feed phase and its incipient phase (amount zero) at a bubble or dew point.</summary>
        private static void SetSaturationPhases(double[] z, double p, double t, bool dew)
        {
            double[] k = WilsonK(p, t);
            State.Phases.Clear();
            State.Pressure = p;
            State.Temperature = t;
            AddPhase("Vapour", dew ? 1 : 0, dew ? z : z.Select((zi, i) => zi * k[i]).ToArray(), k, p, 1);
            AddPhase("Liquid", dew ? 0 : 1, dew ? z.Select((zi, i) => zi / k[i]).ToArray() : z, k, p, 0);
        }

        /// <summary>Flashes at p and t and gives the amount-weighted thermal property of the phases.</summary>
        private static double MixtureProperty(double p, double t, int attribute)
        {
            FlashPT(p, t);
            return State.Phases.Sum(phase => phase.Amount * ThermalProperty(attribute, phase));
        }

        /// <summary>
        /// The internal energy (J/mol) at t of the feed at density rho (mol/dm³); where no
        /// pressure gives that density, −∞ when even the thinnest state is denser (t is too low)
        /// and +∞ when even the densest is thinner (t is too high).
        /// </summary>
        private static double InternalEnergyAtDensity(double t, double rho)
        {
            if (MixtureDensity(MinP, t) > rho) return double.NegativeInfinity;
            if (!Bisect(x => MixtureDensity(x, t) - rho, MinP, MaxP, out double p)) return double.PositiveInfinity;
            return MixtureProperty(p, t, InternalEnergyAttribute);
        }

        /// <summary>Flashes at p and t and gives the molar density (mol/dm³) of the whole feed.</summary>
        private static double MixtureDensity(double p, double t)
        {
            FlashPT(p, t);
            return 1 / State.Phases.Sum(phase => phase.Amount * (phase.Name == "Vapour" ? R * t / p :
                phase.Composition.Select((xi, i) => xi * RackettVolume(State.Feed[i], t)).Sum()));
        }

        /// <summary>Flashes at p and t and gives the vapour fraction, molar (basis 1) or by mass.</summary>
        private static double Quality(double p, double t, int basis)
        {
            FlashPT(p, t);
            double Mass(Phase phase) => basis == 1 ? phase.Amount : phase.Amount * phase.Composition.Select((xi, i) => xi * State.Feed[i].MolarMass).Sum();
            return State.Phases.Where(phase => phase.Name == "Vapour").Sum(Mass) / State.Phases.Sum(Mass);
        }

        private static void FlashPT(double p, double t)
        {
            int type = 1, count = 0, error = 0;
            tf_flash_c(ref type, ref p, ref t, ref count, ref error);
        }

        /// <summary>
        /// Finds x in [low, high] where f, rising, changes sign, by bisection in ln x; false when
        /// it does not, or only at a jump to infinity.
        /// </summary>
        private static bool Bisect(Func<double, double> f, double low, double high, out double x)
        {
            x = double.NaN;
            double lnLow = Math.Log(low), lnHigh = Math.Log(high);
            if (!(f(low) <= 0) || !(f(high) >= 0)) return false;
            for (int i = 0; i < 60; i++)
            {
                x = Math.Exp((lnLow + lnHigh) / 2);
                if (f(x) < 0) lnLow = Math.Log(x); else lnHigh = Math.Log(x);
            }
            return !double.IsInfinity(f(x));
        }
    }
}
