/*
 * Stand-in for the native calculation DLL: the user feed and the properties of its components. A
 * feed is built after a reset by appending built-in, then pseudo, then custom components, and then
 * setting the weights. Component properties are read and written by attribute id at the component's
 * 1-based feed position:
 *   1 Tc (K), 2 Pc (MPa), 3 critical density (mol/dm³), 4 acentric factor, 5 molar mass (g/mol),
 *   6 absolute molar mass, 7 triple-point T (K), 8 triple-point p (MPa), 9 normal boiling point (K),
 *   10 melting point (K), 12 enthalpy of fusion (J/mol), 13 Δcp of fusion (J/(mol K)), 14 Δv of
 *   fusion (cm³/mol), 15 Lennard-Jones ε/k (K), 16 Lennard-Jones σ (Å), 18-25 temperature (K) and
 *   enthalpy (J/mol) of solid-solid transitions 1-4, 26-32 hydrate parameters; other ids up to 32
 *   hold no value.
 * Vectors: 1 ideal-gas Cp polynomial (7 coefficients, Cp = Σ aᵢ Tⁱ in J/(mol K)), 2 reference
 * ideal-gas model (47 values), 3 GERG ideal-gas model (17 values). Parameter 5 selects the
 * ideal-gas model (1 polynomial, 2 reference, 3 GERG).
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.Dll
{
    /// <summary>
    /// One component of the current feed (stand-in).
    /// </summary>
    internal sealed class FeedComponent
    {
        /// <summary>Highest scalar property id.</summary>
        public const int PropertyCount = 32;

        /// <summary>Length of each property vector, by vector id.</summary>
        public static readonly Dictionary<int, int> VectorLengths = new Dictionary<int, int> { { 1, 7 }, { 2, 47 }, { 3, 17 } };

        public string Name;
        public bool SolidsAllowed;
        public bool HydrateFormer;
        /// <summary>Scalar properties by id (index 0 unused); NaN where unknown.</summary>
        public readonly double[] Properties = Enumerable.Repeat(double.NaN, PropertyCount + 1).ToArray();
        public readonly Dictionary<int, double[]> Vectors = new Dictionary<int, double[]>();
        public readonly Dictionary<int, int> Parameters = new Dictionary<int, int> { { 5, 1 } };

        public double Tc => Properties[1];
        public double Pc => Properties[2];
        public double Acentric => Properties[4];
        public double MolarMass => Properties[5];

        /// <summary>Builds a feed component from a row of the built-in table.</summary>
        public static FeedComponent FromBuiltin(BuiltinData data, bool solidsAllowed)
        {
            var component = new FeedComponent { Name = data.Name, SolidsAllowed = solidsAllowed, HydrateFormer = data.HydrateFormer };
            var p = component.Properties;
            p[1] = data.Tc; p[2] = data.Pc; p[3] = 1000 / data.Vc; p[4] = data.Acentric; p[5] = data.MolarMass;
            p[7] = data.Ttp; p[8] = data.Ptp; p[9] = data.Tb; p[10] = data.Tm; p[12] = data.Hfus;
            var polynomial = new double[7];
            Array.Copy(data.Cp, polynomial, data.Cp.Length);
            component.Vectors[1] = polynomial;
            return component;
        }

        /// <summary>Ideal-gas heat capacity (J/(mol K)) from the polynomial.</summary>
        public double IdealCp(double t)
        {
            double cp = 0, power = 1;
            foreach (var a in Vectors[1]) { cp += a * power; power *= t; }
            return cp;
        }
    }

    public static partial class Subroutine
    {
        /// <summary>
        /// Empties the user feed and every result that depends on it; the water activity of hydrate
        /// calculations returns to that of pure water.
        /// </summary>
        public static void tf_reset_user_feed_c(ref int error)
        {
            State.Reset();
            hydrateWaterActivity = 1;
            error = 0;
        }

        /// <summary>
        /// Appends built-in components by id; solidsAllowed holds a 0/1 flag for each.
        /// </summary>
        public static void tf_set_feed_builtin_comps_c(ref int count, int[] ids, int[] solidsAllowed, ref int error)
        {
            error = 0;
            if (count < 1 || ids.Length < count || solidsAllowed.Length < count) { error = InvalidArgument; return; }
            if (ids.Take(count).Any(id => id < 1 || id > Builtins.Length)) { error = UnknownComponent; return; }
            for (int i = 0; i < count; i++)
                Append(FeedComponent.FromBuiltin(Builtins[ids[i] - 1], solidsAllowed[i] != 0));
        }

        /// <summary>
        /// Appends custom components. names holds the lower-case names joined by '|' (length
        /// characters); properties holds 17 values per component: molar mass, Tc, Pc, acentric
        /// factor, triple-point T and p, enthalpy, Δcp and Δv of fusion, then T and enthalpy of
        /// solid-solid transitions 1-4. The melting point is taken as the triple-point temperature.
        /// </summary>
        public static void tf_set_feed_custom_comps_c(ref int count, ref int characters, byte[] names,
            double[,] properties, int[] solidsAllowed, ref int error)
        {
            error = 0;
            var split = ReadText(names, 0, Math.Min(characters, names.Length)).Split('|');
            if (count < 1 || split.Length != count || properties.GetLength(0) < 17 || properties.GetLength(1) < count)
            { error = InvalidArgument; return; }
            int[] ids = { 5, 1, 2, 4, 7, 8, 12, 13, 14, 18, 19, 20, 21, 22, 23, 24, 25 };
            for (int j = 0; j < count; j++)
            {
                var component = new FeedComponent { Name = split[j], SolidsAllowed = solidsAllowed[j] != 0 };
                for (int i = 0; i < ids.Length; i++) component.Properties[ids[i]] = properties[i, j];
                component.Properties[10] = component.Properties[7];
                component.Vectors[1] = new double[7];
                Append(component);
            }
        }

        /// <summary>
        /// Appends pseudocomponents. properties holds 21 values per component: feed fraction,
        /// molar mass, specific gravity, carbon number, Tc, Pc, acentric factor, critical density,
        /// boiling point, melting point, enthalpy, Δcp and Δv of fusion, paraffin, isoparaffin,
        /// naphthene and aromatic fractions, and the ideal-gas Cp coefficients a, b, c, d. names
        /// and solidNames hold one 64-character name per column; a name ending in '#' allows solids.
        /// </summary>
        public static void tf_set_feed_pseudo_comps_c(ref int count, double[,] properties, byte[,] names,
            byte[,] solidNames, ref int error)
        {
            error = 0;
            if (count < 1 || properties.GetLength(0) < 21 || properties.GetLength(1) < count || names.GetLength(1) < count)
            { error = InvalidArgument; return; }
            int[] ids = { 5, 1, 2, 4, 3, 9, 10, 12, 13, 14 };
            int[] columns = { 1, 4, 5, 6, 7, 8, 9, 10, 11, 12 };
            for (int j = 0; j < count; j++)
            {
                var bytes = new byte[names.GetLength(0)];
                for (int i = 0; i < bytes.Length; i++) bytes[i] = names[i, j];
                string name = ReadText(bytes, 0, bytes.Length);
                var component = new FeedComponent { Name = name.TrimEnd('#'), SolidsAllowed = name.EndsWith("#") };
                for (int i = 0; i < ids.Length; i++) component.Properties[ids[i]] = properties[columns[i], j];
                component.Vectors[1] = new[] { properties[17, j], properties[18, j], properties[19, j], properties[20, j], 0, 0, 0 };
                Append(component);
            }
        }

        /// <summary>
        /// Sets the feed amounts, one per feed component in feed order; they are normalised to
        /// mole fractions.
        /// </summary>
        public static void tf_set_feed_weights_c(ref int count, double[] weights, ref int error)
        {
            error = 0;
            if (count != State.Feed.Count || weights.Length < count) { error = InvalidFeed; return; }
            double sum = weights.Take(count).Sum();
            if (weights.Take(count).Any(w => w < 0 || double.IsNaN(w)) || !(sum > 0)) { error = InvalidArgument; return; }
            State.Weights = weights.Take(count).Select(w => w / sum).ToArray();
            State.Phases.Clear();
        }

        /// <summary>Reads scalar property attribute of the component at feed position component.</summary>
        public static void tf_get_component_property_c(ref int attribute, ref int component, ref double value, ref int status)
        {
            status = CheckProperty(attribute, component);
            value = status == 0 ? State.Feed[component - 1].Properties[attribute] : double.NaN;
        }

        /// <summary>Overrides scalar property attribute of the component at feed position component.</summary>
        public static void tf_set_component_property_c(ref int attribute, ref int component, ref double value, ref int status)
        {
            status = CheckProperty(attribute, component);
            if (status == 0) State.Feed[component - 1].Properties[attribute] = value;
        }

        /// <summary>
        /// Reads count values of property vector attribute of the component at feed position
        /// component; a vector never set reads as NaN.
        /// </summary>
        public static void tf_get_component_property_vector_c(ref int attribute, ref int count, ref int component,
            double[] values, ref int status)
        {
            status = CheckVector(attribute, count, component, values);
            if (status != 0) return;
            var stored = State.Feed[component - 1].Vectors.TryGetValue(attribute, out var vector) ? vector : null;
            for (int i = 0; i < count; i++) values[i] = stored?[i] ?? double.NaN;
        }

        /// <summary>
        /// Sets property vector attribute of the component at feed position component from count
        /// finite values; the remaining entries become zero.
        /// </summary>
        public static void tf_set_component_property_vector_c(ref int attribute, ref int count, ref int component,
            double[] values, ref int status)
        {
            status = CheckVector(attribute, count, component, values);
            if (status != 0) return;
            if (values.Take(count).Any(v => double.IsNaN(v) || double.IsInfinity(v))) { status = InvalidArgument; return; }
            var vector = new double[FeedComponent.VectorLengths[attribute]];
            Array.Copy(values, vector, count);
            State.Feed[component - 1].Vectors[attribute] = vector;
        }

        /// <summary>
        /// Sets integer parameter attribute of the component at feed position component: 5 selects
        /// the ideal-gas model (1 polynomial, 2 reference, 3 GERG), which must have been given.
        /// </summary>
        public static void tf_set_component_parameter_c(ref int attribute, ref int component, ref int value, ref int status)
        {
            status = component < 1 || component > State.Feed.Count ? UnknownComponent : attribute != 5 ? UnknownAttribute : 0;
            if (status != 0) return;
            var feedComponent = State.Feed[component - 1];
            if (value < 1 || value > 3 || !feedComponent.Vectors.ContainsKey(value)) { status = InvalidArgument; return; }
            feedComponent.Parameters[attribute] = value;
        }

        /// <summary>
        /// Sets binary interaction vector id for the current feed: coefficients for each pair
        /// (1,2), (1,3) … (2,3) … of the feed, maxRows values per pair, for rows pairs; columns is
        /// the number of feed components the vector was built for.
        /// </summary>
        public static void tf_set_binary_property_vector_c(ref int id, ref int maxRows, ref int rows, ref int columns,
            double[] values, ref int error)
        {
            error = 0;
            int pairs = State.Feed.Count * (State.Feed.Count - 1) / 2;
            if (columns != State.Feed.Count || rows != pairs) { error = InvalidFeed; return; }
            if (id < 1 || maxRows < 1 || values.Length < rows * maxRows) { error = InvalidArgument; return; }
            State.BinaryVectors[id] = values.Take(rows * maxRows).ToArray();
        }

        private static void Append(FeedComponent component)
        {
            State.Feed.Add(component);
            State.Weights = null;
            State.Phases.Clear();
        }

        private static int CheckProperty(int attribute, int component) =>
            component < 1 || component > State.Feed.Count ? UnknownComponent :
            attribute < 1 || attribute > FeedComponent.PropertyCount ? UnknownAttribute : 0;

        private static int CheckVector(int attribute, int count, int component, double[] values) =>
            component < 1 || component > State.Feed.Count ? UnknownComponent :
            !FeedComponent.VectorLengths.TryGetValue(attribute, out int length) ? UnknownAttribute :
            count < 1 || count > length || values.Length < count ? InvalidArgument : 0;
    }
}
