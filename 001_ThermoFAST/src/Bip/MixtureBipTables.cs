/*
 * The binary parameter tables of a mixture, which the BIP editor windows show and edit: one row per
 * pair of mixture components with four coefficients. A row starts from the DLL's value for the pair
 * (its default, read when the feed is loaded) unless the user has overridden it. Edits change the
 * rows; UpdateOverridesLookup turns rows that differ from their defaults into overrides (kept by
 * the pair's component names, so they outlive changes to the mixture), which the feed sends to the
 * DLL as one vector over all pairs. Text in the clipboard format (a header, then one tab-separated
 * line per pair: two component aliases and the four values) is read back by TryUpdateFromString,
 * all or nothing.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using ThermoFAST.Dll;
using ThermoFAST.Mixture;
using ThermoFAST.PureFluid;
using Component = ThermoFAST.PureFluid.Component;

namespace ThermoFAST.Bip
{
    /// <summary>
    /// One pair of mixture components and its four coefficients.
    /// </summary>
    public abstract class PairRow : INotifyPropertyChanged
    {
        private readonly double[] values = new double[4];

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>The alias of the first component.</summary>
        public string Component1 => First.Alias;

        /// <summary>The alias of the second component.</summary>
        public string Component2 => Second.Alias;

        internal MixtureComponent First { get; set; }
        internal MixtureComponent Second { get; set; }

        /// <summary>The DLL's values for the pair.</summary>
        internal BipCoefficients Default { get; set; }

        internal abstract string[] ValueNames { get; }

        /// <summary>The current values as coefficients.</summary>
        internal BipCoefficients Coefficients => new BipCoefficients(values[0], values[1], values[2], values[3]);

        /// <summary>
        /// Takes the given coefficients as the pair's values.
        /// </summary>
        public void Set(BipCoefficients coefficients)
        {
            var source = new[] { coefficients.K1, coefficients.K2, coefficients.K3, coefficients.K4 };
            for (int i = 0; i < 4; i++) SetValue(i, source[i]);
        }

        protected double GetValue(int index) => values[index];

        protected void SetValue(int index, double value)
        {
            values[index] = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(ValueNames[index]));
        }

        internal bool Differs(BipCoefficients other) => other.K1 != values[0] || other.K2 != values[1] || other.K3 != values[2] || other.K4 != values[3];
    }

    /// <summary>
    /// A pair's interaction parameter k = C0 + C1 T, held constant outside Tmin..Tmax (K; zero
    /// means no limit).
    /// </summary>
    public class BipRow : PairRow
    {
        private static readonly string[] names = { nameof(C0), nameof(C1), nameof(Tmin), nameof(Tmax) };

        internal override string[] ValueNames => names;

        public double C0 { get => GetValue(0); set => SetValue(0, value); }
        public double C1 { get => GetValue(1); set => SetValue(1, value); }
        public double Tmin { get => GetValue(2); set => SetValue(2, value); }
        public double Tmax { get => GetValue(3); set => SetValue(3, value); }
    }

    /// <summary>
    /// A pair's reducing parameters of a Helmholtz mixture model.
    /// </summary>
    public class HelmholtzBinaryRow : PairRow
    {
        private static readonly string[] names = { nameof(BetaT), nameof(GammaT), nameof(BetaV), nameof(GammaV) };

        internal override string[] ValueNames => names;

        public double BetaT { get => GetValue(0); set => SetValue(0, value); }
        public double GammaT { get => GetValue(1); set => SetValue(1, value); }
        public double BetaV { get => GetValue(2); set => SetValue(2, value); }
        public double GammaV { get => GetValue(3); set => SetValue(3, value); }
    }

    /// <summary>
    /// The rows of one kind of binary parameter for the pairs of a mixture.
    /// </summary>
    public abstract class PairTable<TRow> where TRow : PairRow, new()
    {
        private readonly Mixture.Mixture mixture;
        private readonly int vectorId;
        private Dictionary<(string, string), BipCoefficients> defaults = new Dictionary<(string, string), BipCoefficients>();

        protected PairTable(Mixture.Mixture mixture, int vectorId)
        {
            this.mixture = mixture;
            this.vectorId = vectorId;
        }

        /// <summary>The rows, one per pair of mixture components.</summary>
        public ObservableCollection<TRow> Items { get; } = new ObservableCollection<TRow>();

        /// <summary>The user's values by pair (component unique names, in either order).</summary>
        public Dictionary<(string, string), BipCoefficients> Overrides { get; } = new Dictionary<(string, string), BipCoefficients>();

        /// <summary>The value a pair has when the DLL holds none.</summary>
        protected abstract BipCoefficients Fallback { get; }

        /// <summary>
        /// Rebuilds the rows for the mixture's pairs: the override where there is one, else the
        /// DLL's value.
        /// </summary>
        public void Refresh()
        {
            Items.Clear();
            var components = mixture.Items;
            for (int i = 0; i < components.Count; i++)
                for (int j = i + 1; j < components.Count; j++)
                {
                    var row = new TRow { First = components[i], Second = components[j] };
                    row.Default = defaults.TryGetValue(Key(row), out var value) ? value : Fallback;
                    row.Set(Find(Overrides, row) ?? row.Default);
                    Items.Add(row);
                }
        }

        /// <summary>Sets every row back to the DLL's values.</summary>
        public void Reset()
        {
            foreach (var row in Items) row.Set(row.Default);
        }

        /// <summary>Sets every value of every row to zero.</summary>
        public void SetZero()
        {
            foreach (var row in Items) row.Set(new BipCoefficients(0, 0, 0, 0));
        }

        /// <summary>The row of a pair of components in either order, or null.</summary>
        public TRow Get(Component component1, Component component2)
            => Items.FirstOrDefault(row => row.First.FluidComponent == component1 && row.Second.FluidComponent == component2
                || row.First.FluidComponent == component2 && row.Second.FluidComponent == component1);

        /// <summary>
        /// Keeps rows that differ from the DLL's values as overrides, and drops the others.
        /// </summary>
        public void UpdateOverridesLookup()
        {
            foreach (var row in Items)
            {
                Overrides.Remove(Key(row));
                Overrides.Remove((Key(row).Item2, Key(row).Item1));
                if (row.Differs(row.Default)) Overrides[Key(row)] = row.Coefficients;
            }
        }

        /// <summary>The rows as tab-separated text under a header; empty when there are none.</summary>
        public override string ToString()
        {
            if (Items.Count == 0) return "";
            var lines = new List<string> { string.Join("\t", new[] { "Component 1", "Component 2" }.Concat(Items[0].ValueNames)) };
            foreach (var row in Items)
            {
                var c = row.Coefficients;
                lines.Add(string.Join("\t", new[] { row.Component1, row.Component2 }
                    .Concat(new[] { c.K1, c.K2, c.K3, c.K4 }.Select(v => v.ToString("R", CultureInfo.InvariantCulture)))));
            }
            return string.Join("\n", lines);
        }

        /// <summary>
        /// Reads values for pairs of the table from text in the ToString format (the header line
        /// may be left out). Nothing changes unless every line is read.
        /// </summary>
        public bool TryUpdateFromString(string text, out string errorMessage)
        {
            var lines = (text ?? "").Replace("\r", "").Split('\n').Where(line => line.Trim() != "").ToList();
            if (lines.Count > 0 && lines[0].StartsWith("Component 1")) lines.RemoveAt(0);
            if (lines.Count == 0)
            {
                errorMessage = "The text holds no binary parameters.";
                return false;
            }
            var updates = new List<(TRow, BipCoefficients)>();
            for (int n = 0; n < lines.Count; n++)
            {
                var cells = lines[n].Split('\t').Select(cell => cell.Trim()).ToArray();
                if (cells.Length != 6)
                {
                    errorMessage = $"Line {n + 1}: expected two components and four values separated by tabs.";
                    return false;
                }
                var row = Items.FirstOrDefault(r => r.Component1 == cells[0] && r.Component2 == cells[1]
                    || r.Component1 == cells[1] && r.Component2 == cells[0]);
                if (row == null)
                {
                    errorMessage = $"Line {n + 1}: {cells[0]} and {cells[1]} are not a pair of this mixture.";
                    return false;
                }
                var values = new double[4];
                for (int k = 0; k < 4; k++)
                    if (!double.TryParse(cells[k + 2], NumberStyles.Float, CultureInfo.InvariantCulture, out values[k]))
                    {
                        errorMessage = $"Line {n + 1}: '{cells[k + 2]}' is not a number.";
                        return false;
                    }
                updates.Add((row, new BipCoefficients(values[0], values[1], values[2], values[3])));
            }
            foreach (var (row, coefficients) in updates) row.Set(coefficients);
            errorMessage = "";
            return true;
        }

        /// <summary>
        /// Reads the DLL's values for the loaded feed (before any override is sent); components
        /// sit at their DllIndex.
        /// </summary>
        internal void ReadDefaults()
        {
            defaults = new Dictionary<(string, string), BipCoefficients>();
            var vector = GetVector();
            foreach (var (row, offset) in Pairs())
                defaults[Key(row)] = new BipCoefficients(vector[offset], vector[offset + 1], vector[offset + 2], vector[offset + 3]);
        }

        /// <summary>
        /// Sends the DLL's values with the overrides in place, when there are overrides for pairs
        /// of the mixture. Gives the DLL's status.
        /// </summary>
        internal int SetDllOverrides()
        {
            var pairs = Pairs().ToList();
            if (!pairs.Any(pair => Find(Overrides, pair.Row) != null)) return 0;
            var vector = GetVector();
            foreach (var (row, offset) in pairs)
                if (Find(Overrides, row) is BipCoefficients c)
                {
                    vector[offset] = c.K1; vector[offset + 1] = c.K2; vector[offset + 2] = c.K3; vector[offset + 3] = c.K4;
                }
            int id = vectorId, maxRows = 4, rows = vector.Length / 4, columns = mixture.DllComponentCount, error = 0;
            Subroutine.tf_set_binary_property_vector_c(ref id, ref maxRows, ref rows, ref columns, vector, ref error);
            return error;
        }

        private double[] GetVector()
        {
            int n = mixture.DllComponentCount;
            int id = vectorId, maxRows = 4, rows = n * (n - 1) / 2, columns = n, error = 0;
            var vector = new double[rows * maxRows];
            Subroutine.tf_get_binary_property_vector_c(ref id, ref maxRows, ref rows, ref columns, vector, ref error);
            return vector;
        }

        /// <summary>
        /// Each pair of the mixture with the offset of its values in the DLL's vector, whose pairs
        /// run (1,2), (1,3) … (2,3) … by feed position.
        /// </summary>
        private IEnumerable<(TRow Row, int Offset)> Pairs()
        {
            int n = mixture.DllComponentCount;
            var components = mixture.Items;
            for (int i = 0; i < components.Count; i++)
                for (int j = i + 1; j < components.Count; j++)
                {
                    int p = System.Math.Min(components[i].DllIndex, components[j].DllIndex);
                    int q = System.Math.Max(components[i].DllIndex, components[j].DllIndex);
                    int pair = (p - 1) * n - (p - 1) * p / 2 + (q - p - 1);
                    yield return (new TRow { First = components[i], Second = components[j] }, 4 * pair);
                }
        }

        private static (string, string) Key(PairRow row) => (row.First.FluidComponent.UniqueName, row.Second.FluidComponent.UniqueName);

        private static BipCoefficients Find(Dictionary<(string, string), BipCoefficients> table, PairRow row)
            => table.TryGetValue(Key(row), out var value) || table.TryGetValue((Key(row).Item2, Key(row).Item1), out value) ? value : null;
    }

    /// <summary>
    /// Interaction parameters of one kind (cubic VLE or SFE, CPA, QCC k or l, ECS) for the pairs
    /// of a mixture.
    /// </summary>
    public class BipTable : PairTable<BipRow>
    {
        public BipTable(Mixture.Mixture mixture, Enum.BipType type) : base(mixture, Dll.Utility.GetPropertyVectorIndex(type)) { }

        protected override BipCoefficients Fallback => new BipCoefficients(0, 0, 0, 0);
    }

    /// <summary>
    /// Reducing parameters of the Helmholtz mixture model for the pairs of a mixture (DLL vector
    /// 10, after the BipType vectors); all four are one where nothing else is known.
    /// </summary>
    public class HelmholtzBinaryTable : PairTable<HelmholtzBinaryRow>
    {
        public HelmholtzBinaryTable(Mixture.Mixture mixture) : base(mixture, 10) { }

        protected override BipCoefficients Fallback => new BipCoefficients(1, 1, 1, 1);
    }
}
