/*
 * Stand-in for the native calculation DLL: the split of a plus fraction into single-carbon-number
 * pseudocomponents (dtlpsd). The molar mass of the plus fraction follows a three-parameter gamma
 * distribution (Whitson 1983) with shape alpha, lower bound eta and mean M+; the groups are cut at
 * eta + 14 i, one carbon number each, and the last group takes the rest of the distribution, so
 * the mole fractions sum to one and their mean molar mass is M+. The specific gravity of each group
 * comes from its molar mass by Soreide's (1989) correlation with Cf = 0.29.
 */
using System;

namespace ThermoFAST.Dll
{
    public static partial class Subroutine
    {
        /// <summary>
        /// Splits a plus fraction of mean molar mass molarMassPlus into n groups. molarMassStart is
        /// the distribution's lower bound, 14 CN - 6 for a plus fraction starting at carbon number
        /// CN. XM[0, i] receives the mole fraction of group i within the plus fraction, XM[1, i] its
        /// molar mass and XM[2, i] its specific gravity; ier is zero on success.
        /// </summary>
        public static void dtlpsd(ref double alpha, ref double molarMassStart, ref double molarMassPlus, ref int n,
            double[,] XM, ref int ier)
        {
            ier = 0;
            if (!(alpha > 0) || !(molarMassStart >= 0) || !(molarMassPlus > molarMassStart) || n < 1
                || XM.GetLength(0) < 3 || XM.GetLength(1) < n)
            { ier = InvalidArgument; return; }
            double beta = (molarMassPlus - molarMassStart) / alpha;
            double lower = 0, lowerNext = 0;
            for (int i = 0; i < n; i++)
            {
                // P(alpha, y) is the share of moles below y; P(alpha + 1, y) the share of mass-weighted moles.
                double y = i == n - 1 ? double.PositiveInfinity : 14.0 * (i + 1) / beta;
                double upper = double.IsPositiveInfinity(y) ? 1 : RegularisedGamma(alpha, y);
                double upperNext = double.IsPositiveInfinity(y) ? 1 : RegularisedGamma(alpha + 1, y);
                double x = upper - lower;
                double molarMass = molarMassStart + (x > 0 ? alpha * beta * (upperNext - lowerNext) / x : 14.0 * (i + 0.5));
                XM[0, i] = x;
                XM[1, i] = molarMass;
                XM[2, i] = 0.2855 + 0.29 * Math.Pow(Math.Max(molarMass - 66, 0), 0.13);
                lower = upper;
                lowerNext = upperNext;
            }
        }

        /// <summary>
        /// The regularised lower incomplete gamma function P(a, x): by its series below x = a + 1,
        /// by its continued fraction above.
        /// </summary>
        private static double RegularisedGamma(double a, double x)
        {
            if (x <= 0) return 0;
            double front = Math.Exp(a * Math.Log(x) - x - LogGamma(a));
            if (x < a + 1)
            {
                double term = 1 / a, sum = term;
                for (int k = 1; k < 500 && Math.Abs(term) > 1e-16 * Math.Abs(sum); k++)
                    sum += term *= x / (a + k);
                return front * sum;
            }
            // Lentz's method for the continued fraction of Q(a, x).
            double b = x + 1 - a, c = 1e300, d = 1 / b, h = d;
            for (int k = 1; k < 500; k++)
            {
                double an = -k * (k - a);
                b += 2;
                d = an * d + b; if (Math.Abs(d) < 1e-300) d = 1e-300;
                c = b + an / c; if (Math.Abs(c) < 1e-300) c = 1e-300;
                d = 1 / d;
                double delta = d * c;
                h *= delta;
                if (Math.Abs(delta - 1) < 1e-16) break;
            }
            return 1 - front * h;
        }

        /// <summary>ln Γ(a) for a > 0 by the Lanczos approximation (g = 7, nine terms).</summary>
        private static double LogGamma(double a)
        {
            double[] c =
            {
                0.99999999999980993, 676.5203681218851, -1259.1392167224028, 771.32342877765313,
                -176.61502916214059, 12.507343278686905, -0.13857109526572012, 9.9843695780195716e-6,
                1.5056327351493116e-7
            };
            if (a < 0.5) return Math.Log(Math.PI / Math.Abs(Math.Sin(Math.PI * a))) - LogGamma(1 - a);
            a -= 1;
            double sum = c[0], t = a + 7.5;
            for (int i = 1; i < c.Length; i++) sum += c[i] / (a + i);
            return 0.5 * Math.Log(2 * Math.PI) + (a + 0.5) * Math.Log(t) - t + Math.Log(sum);
        }
    }
}
