/*
 * Stand-in for the native calculation DLL: the properties of an aqueous solution of two or three
 * ions at 25 °C from the Davies equation, ln γᵢ = zᵢ² h(I) with h(I) = −ln10 A (√I/(1 + √I) − 0.3 I),
 * A = 0.5091 (kg/mol)^½. The excess Gibbs energy per kilogram of water follows by integration,
 * Gᵉˣ/RT = 2∫h dI = −2 ln10 A (I − 2√I + 2 ln(1 + √I) − 0.15 I²), the osmotic coefficient from
 * Gᵉˣ/RT = Σmᵢ ln γᵢ + (1 − φ) Σmᵢ, and the water activity from ln a_w = −φ M_w Σmᵢ. The ions come
 * in trio order: the first electrolyte's own ion, the ion the electrolytes share, the second
 * electrolyte's own ion; two ions make one electrolyte. A mean ionic activity coefficient belongs to
 * each pair (ion 1, ion 2) and (ion 3, ion 2), with the stoichiometry that makes the pair neutral.
 */
using System;
using System.Linq;

namespace ThermoFAST.Dll
{
    public static partial class Subroutine
    {
        /// <summary>Charges of the ions by id (1-39 cations, 40-69 anions), as the electrolyte table numbers them.</summary>
        private static readonly int[] IonCharges =
        {
            0, 1, 1, 2, 2, 1, 1, 1, 2, 3, 3, 2, 2, 2, 2, 2, 3, 1, 3, 2, 3, 3, 3, 2, 2, 3, 2, 3, 1, 3, 3, 1, 2, 1, 1, 1, 1, 1, 2, 3,
            -1, -2, -1, -2, -1, -1, -1, -2, -3, -1, -1, -1, -1, -2, -2, -1, -1, -1, -2, -2, -3, -4, -1, -1, -1, -1, -1, -2, -1, -1
        };

        /// <summary>
        /// Properties of count (2 or 3) ions, by id, at molalities (mol/kg water), in trio order.
        /// properties (12 values) receives: ionic strength, the molality and the single-ion
        /// activity coefficient of each ion, the mean ionic activity coefficient of each
        /// electrolyte, the osmotic coefficient, the water activity and the excess Gibbs energy
        /// (J/kg water); values of a third ion and a second electrolyte are NaN for two ions.
        /// </summary>
        public static void tf_ion_trio_c(ref int count, int[] ionIds, double[] molalities, double[] properties, ref int error)
        {
            error = 0;
            if (count < 2 || count > 3 || ionIds.Take(count).Any(id => id < 1 || id >= IonCharges.Length) ||
                molalities.Take(count).Any(m => !(m >= 0)) || properties.Length < 12)
            {
                error = InvalidArgument;
                return;
            }

            const double a = 0.5091, waterMolarMass = 0.018015, gasConstant = 8.314462618, temperature = 298.15;
            double ln10A = Math.Log(10) * a;
            var charges = ionIds.Take(count).Select(id => IonCharges[id]).ToArray();
            double total = molalities.Take(count).Sum();
            double strength = 0.5 * Enumerable.Range(0, count).Sum(i => molalities[i] * charges[i] * charges[i]);
            double root = Math.Sqrt(strength);
            double h = -ln10A * (root / (1 + root) - 0.3 * strength);
            double g = -2 * ln10A * (strength - 2 * root + 2 * Math.Log(1 + root) - 0.15 * strength * strength);
            double phi = total > 0 ? 1 - (g - 2 * strength * h) / total : 1;

            for (int i = 0; i < 12; i++) properties[i] = double.NaN;
            properties[0] = strength;
            for (int i = 0; i < count; i++)
            {
                properties[1 + i] = molalities[i];
                properties[4 + i] = Math.Exp(charges[i] * charges[i] * h);
            }
            properties[7] = MeanActivityCoefficient(charges[0], charges[1], h);
            if (count == 3) properties[8] = MeanActivityCoefficient(charges[2], charges[1], h);
            properties[9] = phi;
            properties[10] = Math.Exp(-phi * waterMolarMass * total);
            properties[11] = gasConstant * temperature * g;
        }

        /// <summary>
        /// γ± of a neutral pair of ions of charges z1 and z2: ln γ± = (ν1 ln γ1 + ν2 ln γ2)/(ν1 + ν2)
        /// with ν1 = |z2|, ν2 = |z1|, so ln γ± = |z1 z2| h.
        /// </summary>
        private static double MeanActivityCoefficient(int z1, int z2, double h)
        {
            double nu1 = Math.Abs(z2), nu2 = Math.Abs(z1);
            return Math.Exp((nu1 * z1 * z1 * h + nu2 * z2 * z2 * h) / (nu1 + nu2));
        }
    }
}
