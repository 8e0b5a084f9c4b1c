/*
 * Stand-in for the native calculation DLL: its table of built-in components and the functions that
 * list them. Values are published constants: molar mass (g/mol), critical temperature (K), pressure
 * (MPa) and volume (cm³/mol), acentric factor, normal boiling point (K; carbon dioxide: sublimation
 * point), triple-point temperature (K) and pressure (MPa), melting point (K), enthalpy of fusion
 * (J/mol), and ideal-gas heat capacity Cp = a + bT + cT² + dT³ (J/(mol K)). NaN marks a value the
 * table does not hold. Ids are 1-based positions in the table.
 * The n-alkanes from C8 to C40 that the listed rows lack follow them, with constants correlated from
 * the molar mass: normal boiling point, Tb/Tc, Pc and critical density by Riazi and Al-Sahhaf (1996),
 * acentric factor by Edmister (1958), melting point and enthalpy of fusion by Won (1986), ideal-gas
 * Cp by Joback's (1987) group contributions.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.Dll
{
    /// <summary>
    /// One built-in component of the DLL's table (stand-in).
    /// </summary>
    internal sealed class BuiltinData
    {
        public readonly string Name, Formula, Cas, Synonyms;
        public readonly double MolarMass, Tc, Pc, Acentric, Vc, Tb, Ttp, Ptp, Tm, Hfus;
        public readonly double[] Cp;
        public readonly bool HydrateFormer;

        /// <summary>A component can freeze when its melting point and enthalpy of fusion are known.</summary>
        public bool CanFreeze => !double.IsNaN(Tm) && !double.IsNaN(Hfus);

        public BuiltinData(string name, string formula, string cas, string synonyms, double molarMass,
            double tc, double pc, double acentric, double vc, double tb, double ttp, double ptp, double tm,
            double hfus, double[] cp, bool hydrateFormer)
        {
            Name = name; Formula = formula; Cas = cas; Synonyms = synonyms; MolarMass = molarMass;
            Tc = tc; Pc = pc; Acentric = acentric; Vc = vc; Tb = tb; Ttp = ttp; Ptp = ptp; Tm = tm;
            Hfus = hfus; Cp = cp; HydrateFormer = hydrateFormer;
        }
    }

    public static partial class Subroutine
    {
        private const double NaN = double.NaN;

        /// <summary>The built-in components; the id of each is its position plus one.</summary>
        internal static readonly BuiltinData[] Builtins = new[]
        {
            new BuiltinData("Water", "H2O", "7732-18-5", "H2O", 18.015, 647.096, 22.064, 0.3443, 55.95, 373.124, 273.16, 0.000611657, 273.15, 6007, new[] { 32.24, 1.924e-3, 1.055e-5, -3.596e-9 }, false),
            new BuiltinData("Methane", "CH4", "74-82-8", "CH4|C1", 16.043, 190.564, 4.5992, 0.011, 98.6, 111.667, 90.694, 0.011696, 90.69, 939, new[] { 19.25, 5.213e-2, 1.197e-5, -1.132e-8 }, true),
            new BuiltinData("Ethane", "C2H6", "74-84-0", "C2H6|C2", 30.069, 305.32, 4.872, 0.099, 145.5, 184.57, 90.368, 1.14e-6, 90.35, 2720, new[] { 5.409, 1.781e-1, -6.938e-5, 8.713e-9 }, true),
            new BuiltinData("Propane", "C3H8", "74-98-6", "C3H8|C3", 44.096, 369.83, 4.248, 0.152, 200.0, 231.04, 85.525, 1.72e-10, 85.5, 3520, new[] { -4.224, 3.063e-1, -1.586e-4, 3.215e-8 }, true),
            new BuiltinData("n-Butane", "C4H10", "106-97-8", "Butane|nC4", 58.122, 425.12, 3.796, 0.200, 255.0, 272.66, 134.895, 6.74e-7, 134.9, 4660, new[] { 9.487, 3.313e-1, -1.108e-4, -2.822e-9 }, true),
            new BuiltinData("Isobutane", "C4H10", "75-28-5", "i-Butane|iC4|2-Methylpropane", 58.122, 407.8, 3.640, 0.184, 259.0, 261.40, 113.73, 2.0e-8, 113.7, 4540, new[] { -1.390, 3.847e-1, -1.846e-4, 2.895e-8 }, true),
            new BuiltinData("n-Pentane", "C5H12", "109-66-0", "Pentane|nC5", 72.149, 469.7, 3.370, 0.252, 311.0, 309.21, 143.47, 7.6e-8, 143.5, 8400, new[] { -3.626, 4.873e-1, -2.580e-4, 5.305e-8 }, false),
            new BuiltinData("Isopentane", "C5H12", "78-78-4", "i-Pentane|iC5|2-Methylbutane", 72.149, 460.4, 3.380, 0.227, 306.0, 300.98, 112.65, 8.95e-11, 112.7, 5150, new[] { -9.525, 5.066e-1, -2.729e-4, 5.723e-8 }, true),
            new BuiltinData("n-Hexane", "C6H14", "110-54-3", "Hexane|nC6", 86.175, 507.6, 3.025, 0.300, 368.0, 341.86, 177.83, 1.277e-6, 177.8, 13080, new[] { -4.413, 5.820e-1, -3.119e-4, 6.494e-8 }, false),
            new BuiltinData("n-Heptane", "C7H16", "142-82-5", "Heptane|nC7", 100.202, 540.2, 2.740, 0.350, 428.0, 371.53, 182.55, 1.76e-7, 182.6, 14030, new[] { -5.146, 6.762e-1, -3.651e-4, 7.658e-8 }, false),
            new BuiltinData("n-Decane", "C10H22", "124-18-5", "Decane|nC10", 142.282, 617.7, 2.110, 0.490, 624.0, 447.27, 243.5, 1.4e-6, 243.5, 28720, new[] { -7.913, 9.609e-1, -5.288e-4, 1.131e-7 }, false),
            new BuiltinData("n-Hexadecane", "C16H34", "544-76-3", "Hexadecane|Cetane|nC16", 226.441, 723.0, 1.400, 0.717, 969.0, 559.98, 291.33, NaN, 291.3, 51800, new[] { -13.02, 1.529, -8.537e-4, 1.850e-7 }, false),
            new BuiltinData("Benzene", "C6H6", "71-43-2", "Benzol", 78.112, 562.05, 4.895, 0.210, 256.0, 353.22, 278.674, 0.004785, 278.7, 9870, new[] { -33.92, 4.739e-1, -3.017e-4, 7.130e-8 }, false),
            new BuiltinData("Carbon Dioxide", "CO2", "124-38-9", "CO2|Carbonic anhydride", 44.010, 304.1282, 7.3773, 0.224, 94.07, 194.67, 216.592, 0.51795, 216.59, 9020, new[] { 19.80, 7.344e-2, -5.602e-5, 1.715e-8 }, true),
            new BuiltinData("Nitrogen", "N2", "7727-37-9", "N2", 28.014, 126.192, 3.3958, 0.037, 89.4, 77.355, 63.151, 0.012523, 63.15, 710, new[] { 31.15, -1.357e-2, 2.680e-5, -1.168e-8 }, true),
            new BuiltinData("Hydrogen Sulfide", "H2S", "7783-06-4", "H2S|Sulfane", 34.081, 373.2, 8.94, 0.100, 98.5, 212.85, 187.7, 0.02326, 187.7, 2380, new[] { 31.94, 1.436e-3, 2.432e-5, -1.176e-8 }, true),
            new BuiltinData("Hydrogen", "H2", "1333-74-0", "H2|Normal Hydrogen", 2.016, 33.145, 1.2964, -0.216, 64.48, 20.369, 13.957, 0.007358, 13.96, 117, new[] { 27.14, 9.274e-3, -1.381e-5, 7.645e-9 }, false),
            new BuiltinData("Equilibrium Hydrogen", "H2", "1333-74-0", "eH2", 2.016, 32.938, 1.2858, -0.219, 64.36, 20.271, 13.8033, 0.0070420, 13.80, 117, new[] { 27.14, 9.274e-3, -1.381e-5, 7.645e-9 }, false),
            new BuiltinData("Methanol", "CH4O", "67-56-1", "MeOH|Methyl alcohol", 32.042, 512.64, 8.097, 0.565, 117.0, 337.63, 175.61, 1.86e-7, 175.6, 3215, new[] { 21.15, 7.092e-2, 2.587e-5, -2.852e-8 }, false),
            new BuiltinData("Ethanol", "C2H6O", "64-17-5", "EtOH|Ethyl alcohol", 46.068, 513.92, 6.148, 0.649, 167.0, 351.39, 159.0, 4.3e-10, 159.0, 4931, new[] { 9.014, 2.141e-1, -8.390e-5, 1.373e-9 }, false),
            new BuiltinData("Ethylene Glycol", "C2H6O2", "107-21-1", "MEG|Monoethylene glycol|Ethane-1,2-diol", 62.068, 720.0, 8.20, 0.507, 191.0, 470.45, 260.6, NaN, 260.6, 9960, new[] { 35.70, 2.483e-1, -1.497e-4, 3.010e-8 }, false),
            new BuiltinData("Ammonia", "NH3", "7664-41-7", "NH3|R717", 17.031, 405.4, 11.333, 0.253, 72.5, 239.82, 195.49, 0.006091, 195.4, 5660, new[] { 27.31, 2.383e-2, 1.707e-5, -1.185e-8 }, false),
            new BuiltinData("R32", "CH2F2", "75-10-5", "Difluoromethane|HFC-32", 52.023, 351.255, 5.782, 0.277, 122.7, 221.499, 136.34, 4.8e-5, 136.3, NaN, new[] { NaN, NaN, NaN, NaN }, true),
        }.Concat(NormalAlkanes()).ToArray();

        /// <summary>
        /// The n-alkanes from C8 to C40 missing above, by carbon number, name and CAS registry number,
        /// with their constants correlated from the molar mass (see the top of this file).
        /// </summary>
        private static IEnumerable<BuiltinData> NormalAlkanes()
        {
            var alkanes = new (int N, string Name, string Cas)[]
            {
                (8, "Octane", "111-65-9"), (9, "Nonane", "111-84-2"), (11, "Undecane", "1120-21-4"),
                (12, "Dodecane", "112-40-3"), (13, "Tridecane", "629-50-5"), (14, "Tetradecane", "629-59-4"),
                (15, "Pentadecane", "629-62-9"), (17, "Heptadecane", "629-78-7"), (18, "Octadecane", "593-45-3"),
                (19, "Nonadecane", "629-92-5"), (20, "Eicosane", "112-95-8"), (21, "Heneicosane", "629-94-7"),
                (22, "Docosane", "629-97-0"), (23, "Tricosane", "638-67-5"), (24, "Tetracosane", "646-31-1"),
                (25, "Pentacosane", "629-99-2"), (26, "Hexacosane", "630-01-3"), (27, "Heptacosane", "593-49-7"),
                (28, "Octacosane", "630-02-4"), (29, "Nonacosane", "630-03-5"), (30, "Triacontane", "638-68-6"),
                (31, "Hentriacontane", "630-04-6"), (32, "Dotriacontane", "544-85-4"), (33, "Tritriacontane", "630-05-7"),
                (34, "Tetratriacontane", "14167-59-0"), (35, "Pentatriacontane", "630-07-9"), (36, "Hexatriacontane", "630-06-8"),
                (37, "Heptatriacontane", "7194-84-5"), (38, "Octatriacontane", "7194-85-6"), (39, "Nonatriacontane", "7194-86-7"),
                (40, "Tetracontane", "4181-95-7")
            };
            foreach (var (n, name, cas) in alkanes)
            {
                double m = 12.011 * n + 1.008 * (2 * n + 2), ch2 = n - 2;
                // Riazi and Al-Sahhaf: θ = a − exp(b − c M^d), Pc in bar, critical density in g/cm³.
                double tb = 1070 - Math.Exp(6.98291 - 0.02013 * Math.Pow(m, 2.0 / 3));
                double tc = tb / (1.15 - Math.Exp(-0.41966 - 0.02436 * Math.Pow(m, 0.58)));
                double pc = Math.Exp(4.65757 - 0.13423 * Math.Sqrt(m)) / 10;
                double vc = m / (0.26 - Math.Exp(-3.50532 - 1.5e-8 * Math.Pow(m, 2.38)));
                double acentric = 3.0 / 7 * tb / (tc - tb) * Math.Log10(pc / 0.101325) - 1;
                // Won: Tm (K) and ΔHfus = 0.1426 M Tm cal/mol.
                double tm = 374.5 + 0.02617 * m - 20172 / m;
                // Joback: two CH3 and n − 2 CH2 groups.
                double[] cp = { 2 * 19.5 - 0.909 * ch2 - 37.93, 2 * -8.08e-3 + 9.50e-2 * ch2 + 0.210,
                    2 * 1.53e-4 - 5.44e-5 * ch2 - 3.91e-4, 2 * -9.67e-8 + 1.19e-8 * ch2 + 2.06e-7 };
                yield return new BuiltinData("n-" + name, $"C{n}H{2 * n + 2}", cas, $"{name}|nC{n}", m, tc, pc,
                    acentric, vc, tb, NaN, NaN, tm, 4.184 * 0.1426 * m * tm, cp, false);
            }
        }

        /// <summary>Returns the number of built-in components.</summary>
        public static void tf_get_builtin_component_count_c(ref int count)
        {
            count = Builtins.Length;
        }

        /// <summary>
        /// Writes a text attribute of built-in component id: 1 name, 2 chemical formula, 3 CAS
        /// registry number, 4 synonyms separated by '|'.
        /// </summary>
        public static void tf_get_builtin_component_string_c(ref int id, ref int attribute, byte[] text, ref int status)
        {
            status = 0;
            if (id < 1 || id > Builtins.Length) { status = UnknownComponent; return; }
            var data = Builtins[id - 1];
            switch (attribute)
            {
                case 1: WriteText(data.Name, text); break;
                case 2: WriteText(data.Formula, text); break;
                case 3: WriteText(data.Cas, text); break;
                case 4: WriteText(data.Synonyms, text); break;
                default: status = UnknownAttribute; break;
            }
        }

        /// <summary>
        /// Answers a flag of built-in component id (1 yes, 0 no): 1 hydrate former, 2 can freeze.
        /// </summary>
        public static void tf_get_builtin_component_flag_c(ref int id, ref int attribute, ref int value, ref int status)
        {
            status = 0;
            if (id < 1 || id > Builtins.Length) { status = UnknownComponent; return; }
            var data = Builtins[id - 1];
            switch (attribute)
            {
                case 1: value = data.HydrateFormer ? 1 : 0; break;
                case 2: value = data.CanFreeze ? 1 : 0; break;
                default: status = UnknownAttribute; break;
            }
        }
    }
}
