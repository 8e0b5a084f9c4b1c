/*
 * Stand-in for the native calculation DLL: diffusion in the fluid phases of the last phase
 * calculation, in m²/s. Maxwell–Stefan diffusivities Đᵢⱼ: in a vapour by Fuller's correlation,
 * Đᵢⱼ = 0.00143 T^1.75 / (p Mᵢⱼ^½ (Σvᵢ^⅓ + Σvⱼ^⅓)²) cm²/s with p in bar and Mᵢⱼ = 2/(1/Mᵢ + 1/Mⱼ),
 * taking the diffusion volume of the molecule or the sum of its atoms' from the built-in formula
 * (other components: the Tyn–Calus volume at the normal boiling point, 0.285 Vc^1.048); in a
 * liquid from the Wilke–Chang coefficients at infinite dilution, D°ᵢⱼ = 7.4e-8 (φⱼ Mⱼ)^½ T / (ηⱼ Vᵢ^0.6)
 * cm²/s with the solvent viscosity ηⱼ (cP) by Letsou–Stiel, combined by the Vignes rule
 * Đᵢⱼ = D°ᵢⱼ^((1 + xⱼ − xᵢ)/2) D°ⱼᵢ^((1 + xᵢ − xⱼ)/2). The thermodynamic factor Γ is that of an
 * ideal mixture, the identity, and the Fick matrix of the n − 1 independent fluxes (component n
 * the reference) is B⁻¹Γ, with Bᵢᵢ = xᵢ/Đᵢₙ + Σₖ≠ᵢ xₖ/Đᵢₖ and Bᵢⱼ = −xᵢ (1/Đᵢⱼ − 1/Đᵢₙ). For a pure
 * component Đ₁₁ (i = j above) is its self-diffusion coefficient, which stands as its 1 × 1 Fick
 * matrix.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ThermoFAST.Dll
{
    public static partial class Subroutine
    {
        /// <summary>Fuller diffusion volumes of whole molecules, by formula.</summary>
        private static readonly Dictionary<string, double> MolecularDiffusionVolumes = new Dictionary<string, double>
        {
            { "H2", 6.12 }, { "N2", 18.5 }, { "CO2", 26.9 }, { "H2O", 13.1 }, { "NH3", 20.7 },
            { "C6H6", 6 * 15.9 + 6 * 2.31 - 18.3 }
        };

        /// <summary>Fuller diffusion volumes of atoms.</summary>
        private static readonly Dictionary<string, double> AtomicDiffusionVolumes = new Dictionary<string, double>
        {
            { "C", 15.9 }, { "H", 2.31 }, { "O", 6.11 }, { "N", 4.54 }, { "S", 22.9 }, { "F", 14.7 }
        };

        /// <summary>Wilke–Chang association factors of solvents, by name; 1 for the others.</summary>
        private static readonly Dictionary<string, double> AssociationFactors = new Dictionary<string, double>
        {
            { "Water", 2.6 }, { "Methanol", 1.9 }, { "Ethanol", 1.5 }
        };

        /// <summary>
        /// Reads diffusion attribute of a fluid phase as a count × count matrix: 1 Maxwell–Stefan
        /// diffusivities (count = number of feed components), 2 thermodynamic factor, 3 Fick
        /// diffusion coefficients (count = feed components − 1, or 1 for a pure component).
        /// Diffusivities in m²/s.
        /// </summary>
        public static void tf_get_phase_diffusion_c(ref int attribute, ref int phase, ref int count, double[,] values, ref int error)
        {
            int n = State.Feed.Count, m = Math.Max(n - 1, 1);
            error = attribute < 1 || attribute > 3 ? UnknownAttribute :
                phase < 1 || phase > State.Phases.Count || State.Phases[phase - 1].Name == "Solid" ||
                count != (attribute == 1 ? n : m) || values.GetLength(0) < count || values.GetLength(1) < count ? InvalidArgument : 0;
            if (error != 0) return;
            var selected = State.Phases[phase - 1];
            double[] x = selected.Composition;
            double t = State.Temperature, p = State.Pressure;
            var ms = new double[n, n];
            for (int i = 0; i < n; i++)
                for (int j = 0; j < n; j++)
                    ms[i, j] = selected.Name == "Vapour" ? Fuller(State.Feed[i], State.Feed[j], t, p)
                        : Math.Pow(WilkeChang(State.Feed[i], State.Feed[j], t), (1 + x[j] - x[i]) / 2) *
                          Math.Pow(WilkeChang(State.Feed[j], State.Feed[i], t), (1 + x[i] - x[j]) / 2);
            double[,] result;
            if (attribute == 1 || (attribute == 3 && n == 1)) result = ms;
            else if (attribute == 2)
            {
                result = new double[m, m];
                for (int i = 0; i < m; i++) result[i, i] = 1;
            }
            else
            {
                var b = new double[m, m];
                for (int i = 0; i < m; i++)
                    for (int j = 0; j < m; j++)
                        b[i, j] = i == j ? x[i] / ms[i, n - 1] + Enumerable.Range(0, n).Where(k => k != i).Sum(k => x[k] / ms[i, k])
                            : -x[i] * (1 / ms[i, j] - 1 / ms[i, n - 1]);
                result = Invert(b);
            }
            for (int i = 0; i < count; i++)
                for (int j = 0; j < count; j++)
                    values[i, j] = result[i, j];
        }

        /// <summary>Fuller's gas diffusivity (m²/s) of a pair at t (K) and p (MPa).</summary>
        private static double Fuller(FeedComponent a, FeedComponent b, double t, double p)
        {
            double molarMass = 2 / (1 / a.MolarMass + 1 / b.MolarMass);
            double volumes = Math.Pow(DiffusionVolume(a), 1.0 / 3) + Math.Pow(DiffusionVolume(b), 1.0 / 3);
            return 0.00143 * Math.Pow(t, 1.75) / (p * 10 * Math.Sqrt(molarMass) * volumes * volumes) * 1e-4;
        }

        /// <summary>Fuller diffusion volume of a component: molecular, from its atoms, or Tyn–Calus.</summary>
        private static double DiffusionVolume(FeedComponent c)
        {
            string formula = Builtins.FirstOrDefault(b => b.Name == c.Name)?.Formula;
            if (formula == null) return BoilingPointVolume(c);
            if (MolecularDiffusionVolumes.TryGetValue(formula, out double volume)) return volume;
            foreach (Match atom in Regex.Matches(formula, "([A-Z][a-z]?)([0-9]*)"))
                volume += AtomicDiffusionVolumes[atom.Groups[1].Value] * (atom.Groups[2].Value == "" ? 1 : int.Parse(atom.Groups[2].Value));
            return volume;
        }

        /// <summary>Tyn–Calus molar volume at the normal boiling point (cm³/mol) from the critical density.</summary>
        private static double BoilingPointVolume(FeedComponent c) => 0.285 * Math.Pow(1000 / c.Properties[3], 1.048);

        /// <summary>Wilke–Chang diffusivity (m²/s) of solute infinitely dilute in solvent at t (K).</summary>
        private static double WilkeChang(FeedComponent solute, FeedComponent solvent, double t)
        {
            double association = AssociationFactors.TryGetValue(solvent.Name, out double factor) ? factor : 1;
            return 7.4e-12 * Math.Sqrt(association * solvent.MolarMass) * t /
                   (LiquidViscosity(solvent, t) * Math.Pow(BoilingPointVolume(solute), 0.6));
        }

        /// <summary>Letsou–Stiel saturated liquid viscosity (cP), the reduced temperature held at most 1.</summary>
        private static double LiquidViscosity(FeedComponent c, double t)
        {
            double tr = Math.Min(t / c.Tc, 1);
            double xi = Math.Pow(c.Tc, 1.0 / 6) / (Math.Sqrt(c.MolarMass) * Math.Pow(c.Pc / 0.101325, 2.0 / 3));
            return (0.015174 - 0.02135 * tr + 0.0075 * tr * tr + c.Acentric * (0.042552 - 0.07674 * tr + 0.034 * tr * tr)) / xi;
        }

        /// <summary>Inverse of a square matrix by Gauss–Jordan elimination with partial pivoting.</summary>
        private static double[,] Invert(double[,] a)
        {
            int n = a.GetLength(0);
            var work = (double[,])a.Clone();
            var inverse = new double[n, n];
            for (int i = 0; i < n; i++) inverse[i, i] = 1;
            for (int c = 0; c < n; c++)
            {
                int pivot = Enumerable.Range(c, n - c).OrderByDescending(r => Math.Abs(work[r, c])).First();
                for (int j = 0; j < n; j++)
                {
                    (work[c, j], work[pivot, j]) = (work[pivot, j], work[c, j]);
                    (inverse[c, j], inverse[pivot, j]) = (inverse[pivot, j], inverse[c, j]);
                }
                double d = work[c, c];
                for (int j = 0; j < n; j++) { work[c, j] /= d; inverse[c, j] /= d; }
                for (int r = 0; r < n; r++)
                {
                    if (r == c) continue;
                    double f = work[r, c];
                    for (int j = 0; j < n; j++) { work[r, j] -= f * work[c, j]; inverse[r, j] -= f * inverse[c, j]; }
                }
            }
            return inverse;
        }
    }
}
