/*
 * The user's mixture: its components with their amounts, the user's overrides of component
 * properties, flags and ideal-gas heat capacities (kept by component alias), the binary parameter
 * tables, and the sources of the models in use. The component tables (PopulateComponentTables) are
 * read from the DLL after the feed is loaded, so they show what the DLL computes with; edits in
 * them become overrides (UpdateComponentAttributeOverrides, CommitIdealHeatCapacityOverrides),
 * which the next feed writes into the DLL (SetDllOverrides). The DLL's feed holds built-in
 * components first, then pseudocomponents, then custom components, each in mixture order (DllIndex).
 *
 * Component property ids (the DLL's): 1-16 basic constants, 12-14 and 18-25 the classical solid
 * model (fusion, solid-solid transitions), 26-32 the Zhu hydrate model (26 for every former, then
 * the Langmuir constants C = A/T exp(B/T) of the small, large sI and large sII cages). Flags 1-3
 * say which cages a component may occupy.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.Json;
using ThermoFAST.Bip;
using ThermoFAST.ComponentAttributes;
using ThermoFAST.Dll;
using ThermoFAST.ModelSources;
using ThermoFAST.PureFluid;

namespace ThermoFAST.Mixture
{
    /// <summary>
    /// A mixture of components with amounts, overrides and binary parameters.
    /// </summary>
    public class Mixture
    {
        private static readonly (int Index, string Name, string Unit)[] basicRows =
        {
            (1, "Critical temperature", "K"), (2, "Critical pressure", "MPa"), (3, "Critical density", "mol/dm³"),
            (4, "Acentric factor", "-"), (5, "Molar mass", "g/mol"), (6, "Absolute molar mass", "g/mol"),
            (7, "Triple point temperature", "K"), (8, "Triple point pressure", "MPa"), (9, "Normal boiling point", "K"),
            (10, "Melting point", "K"), (15, "Lennard-Jones energy ε/k", "K"), (16, "Lennard-Jones diameter σ", "Å")
        };
        private static readonly (int Index, string Name, string Unit)[] classicalSolidRows =
        {
            (12, "Enthalpy of fusion", "J/mol"), (13, "Heat capacity change of fusion", "J/(mol K)"), (14, "Volume change of fusion", "cm³/mol"),
            (18, "Solid-solid transition 1 temperature", "K"), (19, "Solid-solid transition 1 enthalpy", "J/mol"),
            (20, "Solid-solid transition 2 temperature", "K"), (21, "Solid-solid transition 2 enthalpy", "J/mol"),
            (22, "Solid-solid transition 3 temperature", "K"), (23, "Solid-solid transition 3 enthalpy", "J/mol"),
            (24, "Solid-solid transition 4 temperature", "K"), (25, "Solid-solid transition 4 enthalpy", "J/mol")
        };
        private static readonly (int Index, string Name, string Unit)[] zhuHydrateRows =
        {
            (26, "Hydrate former parameter", "-"), (27, "Small cage Langmuir A", "K/MPa"), (28, "Small cage Langmuir B", "K"),
            (29, "Large sI cage Langmuir A", "K/MPa"), (30, "Large sI cage Langmuir B", "K"),
            (31, "Large sII cage Langmuir A", "K/MPa"), (32, "Large sII cage Langmuir B", "K")
        };
        /// <summary>The source of each model, by model name.</summary>
        private static readonly Dictionary<string, string> modelSourceKeys = new Dictionary<string, string>
        {
            [Models.FluidModel.PengRobinson76.Name] = "1976-PEN-ROB-0", [Models.FluidModel.PengRobinson78.Name] = "1976-PEN-ROB-0",
            [Models.FluidModel.SoaveRedlichKwong.Name] = "1972-SOA-SOA-0", [Models.FluidModel.CpaPengRobinson.Name] = "1996-KON-TAS-0",
            [Models.FluidModel.CpaSoaveRedlichKwong.Name] = "1996-KON-TAS-0", [Models.FluidModel.Gerg2008.Name] = "2012-KUN-WAG-0",
            [Models.MixingRuleModel.CompositionDependent.Name] = "2007-ZHU-ZHU-0",
            [Models.SolidModel.Classical.Name] = "1999-PRA-AZE-0", [Models.SolidModel.Poynting.Name] = "1999-PRA-AZE-0",
            [Models.TransportModel.ResidualEntropyScaling.Name] = "1977-ROS-ROS-0", [Models.TransportModel.ExtendedCorrespondingStates.Name] = "1981-ELY-HAN-0",
            ["Temperature Polynomial"] = "1987-REI-POL-0", ["GERG Hyperbolic"] = "2012-KUN-WAG-0"
        };

        private readonly TFCalculator calculator;
        /// <summary>The aliases the component tables were populated for.</summary>
        private string[] tableAliases = new string[0];

        public Mixture(TFCalculator calculator)
        {
            this.calculator = calculator;
            CubicBipVle = new BipTable(this, Enum.BipType.CubicVle);
            CubicBipSfe = new BipTable(this, Enum.BipType.CubicSfe);
            CpaBip = new BipTable(this, Enum.BipType.Cpa);
            QccBipK = new BipTable(this, Enum.BipType.QccK);
            QccBipL = new BipTable(this, Enum.BipType.QccL);
            EcsViscH = new BipTable(this, Enum.BipType.EcsViscH);
            EcsViscF = new BipTable(this, Enum.BipType.EcsViscF);
            EcsTcndH = new BipTable(this, Enum.BipType.EcsTcndH);
            EcsTcndF = new BipTable(this, Enum.BipType.EcsTcndF);
            HelmholtzBinary = new HelmholtzBinaryTable(this);
        }

        /// <summary>The components, in mixture order.</summary>
        public ObservableCollection<MixtureComponent> Items { get; } = new ObservableCollection<MixtureComponent>();

        public int Count => Items.Count;

        /// <summary>The sum of the amounts.</summary>
        public double TotalWeight => Items.Sum(c => c.Weight);

        public bool ContainsWater => Items.Any(c => c.FluidComponent.IsWater);

        public int BuiltinComponentCount => Items.Count(c => c.FluidComponent is BuiltinComponent);

        /// <summary>The number of DLL feed components the mixture occupies.</summary>
        public int DllComponentCount => Items.Sum(c => c.FluidComponent.DllComponentCount);

        /// <summary>The aliases, in mixture order.</summary>
        public string[] ComponentNames => Items.Select(c => c.Alias).ToArray();

        /// <summary>Whether the DLL holds this mixture's feed (set by the feed, cleared by changes).</summary>
        internal bool FeedLoaded { get; set; }

        public Dictionary<string, Dictionary<int, ComponentPropertyOverride>> ComponentPropertyOverrides { get; } =
            new Dictionary<string, Dictionary<int, ComponentPropertyOverride>>();

        public Dictionary<string, Dictionary<int, ComponentFlagOverride>> ComponentFlagOverrides { get; } =
            new Dictionary<string, Dictionary<int, ComponentFlagOverride>>();

        public Dictionary<string, IdealHeatCapacityOverride> IdealHeatCapacityOverrides { get; } =
            new Dictionary<string, IdealHeatCapacityOverride>();

        /// <summary>Whole polynomial coefficient arrays that replace a component's, by alias (Cp0 series table).</summary>
        public Dictionary<string, Cp0SeriesOverride> Cp0SeriesOverrides { get; } = new Dictionary<string, Cp0SeriesOverride>();

        /// <summary>The number of components with an override of any kind.</summary>
        public int ComponentOverrideCount => ComponentPropertyOverrides.Keys.Concat(ComponentFlagOverrides.Keys)
            .Concat(IdealHeatCapacityOverrides.Keys).Distinct().Count();

        public ComponentPropertyTable BasicComponentProperties { get; } = new ComponentPropertyTable("basic component property");
        public ComponentPropertyTable ClassicalSolidComponentProperties { get; } = new ComponentPropertyTable("classical solid property");
        public ComponentPropertyTable ZhuHydrateComponentProperties { get; } = new ComponentPropertyTable("hydrate property");
        public PolynomialHeatCapacityTable PolynomialHeatCapacityTable { get; } = new PolynomialHeatCapacityTable();
        public ComponentFlagVector ZhuSmallCageCanForm { get; } = new ComponentFlagVector(1);
        public ComponentFlagVector ZhuLargeSICageCanForm { get; } = new ComponentFlagVector(2);
        public ComponentFlagVector ZhuLargeSIICageCanForm { get; } = new ComponentFlagVector(3);

        /// <summary>An ideal-gas heat-capacity editor per component, built by PopulateComponentTables.</summary>
        public List<IdealHeatCapacityComponent> IdealHeatCapacityComponents { get; } = new List<IdealHeatCapacityComponent>();

        public BipTable CubicBipVle { get; }
        public BipTable CubicBipSfe { get; }
        public BipTable CpaBip { get; }
        public BipTable QccBipK { get; }
        public BipTable QccBipL { get; }
        public BipTable EcsViscH { get; }
        public BipTable EcsViscF { get; }
        public BipTable EcsTcndH { get; }
        public BipTable EcsTcndF { get; }
        public HelmholtzBinaryTable HelmholtzBinary { get; }

        private IEnumerable<BipTable> BipTables => new[] { CubicBipVle, CubicBipSfe, CpaBip, QccBipK, QccBipL, EcsViscH, EcsViscF, EcsTcndH, EcsTcndF };

        /// <summary>
        /// The overrides of every binary table as the user data keep them: by table (its BipType,
        /// or HelmholtzBinary), then by pair ("component 1\tcomponent 2"), the four values. Setting
        /// it replaces them all (null drops them) and rebuilds the tables.
        /// </summary>
        public Dictionary<string, Dictionary<string, double[]>> BipOverrides
        {
            get => OverrideTables.ToDictionary(t => t.Name, t => t.Overrides.ToDictionary(o => o.Key.Item1 + "\t" + o.Key.Item2, o => o.Value.ToArray()));
            set
            {
                foreach (var (name, overrides) in OverrideTables)
                {
                    overrides.Clear();
                    if (value != null && value.TryGetValue(name, out var pairs))
                        foreach (var pair in pairs)
                            overrides[(pair.Key.Split('\t')[0], pair.Key.Split('\t')[1])] = new BipCoefficients(pair.Value[0], pair.Value[1], pair.Value[2], pair.Value[3]);
                }
                RefreshBinaryAttributes();
            }
        }

        private IEnumerable<(string Name, Dictionary<(string, string), BipCoefficients> Overrides)> OverrideTables =>
            BipTables.Select((table, i) => (((Enum.BipType)(i + 1)).ToString(), table.Overrides)).Append((nameof(HelmholtzBinary), HelmholtzBinary.Overrides));

        public ModelSourceList<MixtureModelSource> MixtureModelSources { get; } =
            new ModelSourceList<MixtureModelSource>(new[] { "Property", "Value" }, row => new[] { row.Property, row.Value });
        public ModelSourceList<ComponentModelSource> ComponentFluidModelSources { get; } =
            new ModelSourceList<ComponentModelSource>(new[] { "Component" }, row => new[] { row.Component });
        public ModelSourceList<ComponentModelSource> ComponentSolidModelSources { get; } =
            new ModelSourceList<ComponentModelSource>(new[] { "Component" }, row => new[] { row.Component });
        public ModelSourceList<BinaryModelSource> BinaryModelSources { get; } =
            new ModelSourceList<BinaryModelSource>(new[] { "Component 1", "Component 2" }, row => new[] { row.Component1, row.Component2 });

        /// <summary>
        /// Adds a component with its amount; the alias is made unique in the mixture.
        /// </summary>
        public void AddComponent(MixtureComponent component)
        {
            string alias = component.Alias;
            for (int n = 2; ContainsComponent(alias); n++) alias = component.Alias + " (" + n + ")";
            component.Alias = alias;
            component.Owner = this;
            Items.Add(component);
            FeedLoaded = false;
        }

        /// <summary>
        /// Adds a component with its amount and whether it may form a solid.
        /// </summary>
        public void AddComponent(Component component, double weight, bool canFormSolid)
            => AddComponent(new MixtureComponent(component, weight, canFormSolid));

        /// <summary>
        /// Ends a run of additions: numbers the components and places them in the DLL's feed
        /// (built-in components first), and rebuilds the binary tables.
        /// </summary>
        public void CompleteAdding()
        {
            int position = 1;
            foreach (var component in Items.OrderBy(c => c.FluidComponent is BuiltinComponent ? 0 : c.FluidComponent is Pseudocomponent ? 1 : 2))
            {
                component.DllIndex = position;
                position += component.FluidComponent.DllComponentCount;
            }
            for (int i = 0; i < Items.Count; i++) Items[i].Index = i;
            RefreshBinaryAttributes();
        }

        /// <summary>Removes every component (the overrides stay).</summary>
        public void ClearComponents()
        {
            Items.Clear();
            FeedLoaded = false;
            CompleteAdding();
        }

        /// <summary>Removes every component.</summary>
        public void Clear() => ClearComponents();

        /// <summary>Sets every amount to zero.</summary>
        public void ClearWeights()
        {
            foreach (var component in Items) component.Weight = 0;
        }

        /// <summary>Scales the amounts to sum to one; all-zero amounts stay.</summary>
        public void Normalise()
        {
            double total = TotalWeight;
            if (!(total > 0)) return;
            foreach (var component in Items) component.Weight /= total;
        }

        /// <summary>Gives the last component what the others leave of one (none if they exceed it).</summary>
        public void FillBalance()
        {
            if (Count == 0) return;
            var last = Items[Count - 1];
            last.Weight = Math.Max(0, 1 - (TotalWeight - last.Weight));
        }

        /// <summary>Whether a component goes by this alias.</summary>
        public bool ContainsComponent(string alias) => Items.Any(c => c.Alias == alias);

        /// <summary>Whether a component of the named component set is in the mixture.</summary>
        public bool ContainsComponentSetMember(string componentSetName) => Items.Any(c => c.FluidComponent.ComponentSetName == componentSetName);

        /// <summary>The mixture's entry for a pure component, or null.</summary>
        public MixtureComponent GetComponent(Component component) => Items.FirstOrDefault(c => c.FluidComponent == component);

        /// <summary>Allows or forbids solid formation for every component.</summary>
        public void ToggleSolidFormation(bool canFormSolid)
        {
            foreach (var component in Items) component.CanFormSolid = canFormSolid;
        }

        /// <summary>The component whose solubility the solubility curve gives.</summary>
        public MixtureComponent Solute { get; set; }

        /// <summary>
        /// The composition as tab-separated text: a header, then alias, component, amount,
        /// component set and whether it may form a solid for each component.
        /// </summary>
        public override string ToString()
            => string.Join("\n", new[] { "Alias\tComponent\tWeight\tComponent Set\tCan Form Solid" }.Concat(Items.Select(c =>
                string.Join("\t", c.Alias, c.Name, c.Weight.ToString("R", CultureInfo.InvariantCulture), c.ComponentSet, c.CanFormSolid))));

        /// <summary>
        /// Replaces the components with those of text in the ToString form (the last two columns
        /// may be left out: the built-in set, no solid). Components not found are left out with a
        /// message; a negative amount becomes zero with a message, as when typed.
        /// </summary>
        public void PopulateFromString(string text)
        {
            Items.Clear();
            foreach (var line in text.Replace("\r", "").Split('\n').Skip(1).Where(l => l.Trim() != ""))
            {
                var cells = line.Split('\t').Select(cell => cell.Trim()).ToArray();
                string setName = cells.Length > 3 && cells[3] != "" ? cells[3] : Dll.ComponentSet.AllPureComponents.Name;
                var component = cells.Length > 2 ? calculator.ComponentSets.FromName(setName)?.FromName(cells[1]) : null;
                if (component == null || !double.TryParse(cells[2], NumberStyles.Float, CultureInfo.InvariantCulture, out double weight))
                {
                    calculator.Messages.Enqueue(new Message.ComponentSetDoesNotContainComponent(setName, cells.Length > 1 ? cells[1] : cells[0]));
                    continue;
                }
                if (weight < 0)
                {
                    calculator.Messages.Enqueue(new Message.InvalidNonNegativeParameter("Weighting"));
                    weight = 0;
                }
                AddComponent(new MixtureComponent(component, weight, cells.Length > 4 && bool.TryParse(cells[4], out bool solid) && solid) { Alias = cells[0] });
            }
            CompleteAdding();
        }

        /// <summary>
        /// Writes the mixture as JSON: for each component its alias, name, component set, amount
        /// and whether it may form a solid.
        /// </summary>
        public void Save(string fileName) => File.WriteAllText(fileName, ExportJson());

        /// <summary>The mixture as the JSON Save writes.</summary>
        public string ExportJson()
        {
            var components = Items.Select(c => new Dictionary<string, object>
            {
                ["alias"] = c.Alias, ["name"] = c.Name, ["componentSet"] = c.ComponentSet, ["weight"] = c.Weight, ["canFormSolid"] = c.CanFormSolid
            });
            return JsonSerializer.Serialize(new Dictionary<string, object> { ["components"] = components.ToList() });
        }

        /// <summary>
        /// Puts amounts read as mole fractions on the basis the user's composition unit shows:
        /// for a mass unit each becomes x M / Σ x M; molar amounts stay.
        /// </summary>
        public void ConvertLoadedMolarWeightsToDisplayBasis()
        {
            if (calculator.UserUnits.CompositionUnit.Type != Physical.UnitType.MassComposition) return;
            double total = Items.Sum(c => c.Weight * c.FluidComponent.MolarMass);
            if (!(total > 0)) return;
            foreach (var component in Items) component.Weight = component.Weight * component.FluidComponent.MolarMass / total;
        }

        /// <summary>
        /// Takes each component again from its (reloaded) component set, keeping alias, amount and
        /// solid flag.
        /// </summary>
        public void RefreshComponentData()
        {
            for (int i = 0; i < Items.Count; i++)
            {
                var old = Items[i];
                var component = calculator.ComponentSets.FromName(old.ComponentSet)?.FromName(old.Name);
                if (component != null && component != old.FluidComponent)
                    Items[i] = new MixtureComponent(component, old.Weight, old.CanFormSolid) { Alias = old.Alias, Owner = this };
            }
            FeedLoaded = false;
            CompleteAdding();
        }

        /// <summary>Rebuilds every binary table from the DLL's values and the overrides.</summary>
        public void RefreshBinaryAttributes()
        {
            foreach (var table in BipTables) table.Refresh();
            HelmholtzBinary.Refresh();
        }

        /// <summary>
        /// Fills the component tables and the ideal-gas editors from the DLL, loading the feed
        /// first if the DLL does not hold it; with no components, the tables hold their rows only.
        /// </summary>
        public void PopulateComponentTables()
        {
            using var operation = DllOperation.Enter();
            if (Count > 0 && !FeedLoaded && !calculator.TrySetDllUserFeed(false)) return;
            tableAliases = ComponentNames;
            Populate(BasicComponentProperties, basicRows);
            Populate(ClassicalSolidComponentProperties, classicalSolidRows);
            Populate(ZhuHydrateComponentProperties, zhuHydrateRows);
            foreach (var flags in new[] { ZhuSmallCageCanForm, ZhuLargeSICageCanForm, ZhuLargeSIICageCanForm })
            {
                flags.Values = Items.Select(c => GetFlag(flags.FlagIndex, c.DllIndex)).ToArray();
                flags.DefaultValues = Items.Select((c, i) => ComponentFlagOverrides.TryGetValue(c.Alias, out var set)
                    && set.TryGetValue(flags.FlagIndex, out var flag) ? flag.DefaultValue : flags.Values[i]).ToArray();
            }
            var polynomials = Items.Select(c => Wrapper.GetComponentPropertyVector(1, 7, c.DllIndex)).ToArray();
            var table = PolynomialHeatCapacityTable;
            table.Items.Clear();
            for (int term = 0; term < 7; term++)
                table.Items.Add(new PolynomialHeatCapacityRow(term, polynomials.Select(p => p[term])));
            table.TermCounts = polynomials.Select(p => Array.FindLastIndex(p, a => a != 0) + 1).ToArray();
            IdealHeatCapacityComponents.Clear();
            foreach (var component in Items)
            {
                int position = component.DllIndex, attribute = 5, model = 0, status = 0;
                Subroutine.tf_get_component_parameter_c(ref attribute, ref position, ref model, ref status);
                component.ResolvedAttributes = new ResolvedAttributes(new Dictionary<int, int> { [5] = model },
                    new Dictionary<int, double[]> { [1] = polynomials[component.Index],
                        [2] = Given(Wrapper.GetComponentPropertyVector(2, 47, position)), [3] = Given(Wrapper.GetComponentPropertyVector(3, 17, position)) });
                IdealHeatCapacityComponents.Add(new IdealHeatCapacityComponent(component,
                    IdealHeatCapacityOverrides.TryGetValue(component.Alias, out var previous) ? previous : null));
            }
        }

        /// <summary>A vector the DLL holds no values for (NaN) reads as zeros: no terms, no constants.</summary>
        private static double[] Given(double[] vector) => vector.Select(v => double.IsNaN(v) ? 0 : v).ToArray();

        private void Populate(ComponentPropertyTable table, (int Index, string Name, string Unit)[] rows)
        {
            table.ColumnNames = new[] { "Property", "Symbol", "Unit" }.Concat(ComponentNames).ToArray();
            table.Items.Clear();
            foreach (var (index, name, unit) in rows)
            {
                var row = new ComponentPropertyRow(index, name, unit, Items.Select(c => Wrapper.GetComponentProperty(index, c.DllIndex)));
                row.DefaultValues = Items.Select((c, i) => ComponentPropertyOverrides.TryGetValue(c.Alias, out var set)
                    && set.TryGetValue(index, out var value) ? value.DefaultValue : row.Values[i]).ToArray();
                table.Items.Add(row);
            }
        }

        private static bool GetFlag(int flag, int position)
        {
            int value = 0, status = 0;
            Subroutine.tf_get_component_flag_c(ref flag, ref position, ref value, ref status);
            return value != 0;
        }

        /// <summary>
        /// Keeps the edited table values that differ from the DLL's as overrides, and drops the
        /// overrides edited back to the DLL's values.
        /// </summary>
        public void UpdateComponentAttributeOverrides()
        {
            if (!tableAliases.SequenceEqual(ComponentNames)) return;
            foreach (var component in Items)
            {
                int i = component.Index;
                var properties = ComponentPropertyOverrides.TryGetValue(component.Alias, out var p) ? p : new Dictionary<int, ComponentPropertyOverride>();
                foreach (var row in BasicComponentProperties.Items.Concat(ClassicalSolidComponentProperties.Items).Concat(ZhuHydrateComponentProperties.Items))
                {
                    properties.Remove(row.PropertyIndex);
                    if (!row.Values[i].Equals(row.DefaultValues[i]))
                        properties[row.PropertyIndex] = new ComponentPropertyOverride(component.Alias, row.PropertyIndex, row.DefaultValues[i], row.Values[i]);
                }
                Store(ComponentPropertyOverrides, component.Alias, properties);
                var flags = ComponentFlagOverrides.TryGetValue(component.Alias, out var f) ? f : new Dictionary<int, ComponentFlagOverride>();
                foreach (var vector in new[] { ZhuSmallCageCanForm, ZhuLargeSICageCanForm, ZhuLargeSIICageCanForm })
                {
                    flags.Remove(vector.FlagIndex);
                    if (vector.Values[i] != vector.DefaultValues[i])
                        flags[vector.FlagIndex] = new ComponentFlagOverride(component.Alias, vector.FlagIndex, vector.DefaultValues[i], vector.Values[i]);
                }
                Store(ComponentFlagOverrides, component.Alias, flags);
                var coefficients = PolynomialHeatCapacityTable.Coefficients(i);
                var builtin = component.FluidComponent.PolynomialHeatCapacityCoefficients;
                var polynomial = coefficients.Concat(new double[7]).Take(7).SequenceEqual(builtin.Concat(new double[7]).Take(7)) ? null : coefficients;
                var ideal = IdealHeatCapacityOverrides.TryGetValue(component.Alias, out var o) ? o : new IdealHeatCapacityOverride();
                ideal.Polynomial = polynomial;
                if (ideal.Model == null && ideal.Polynomial == null && ideal.Reference == null && ideal.Gerg == null)
                    IdealHeatCapacityOverrides.Remove(component.Alias);
                else IdealHeatCapacityOverrides[component.Alias] = ideal;
            }
        }

        private static void Store<T>(Dictionary<string, Dictionary<int, T>> overrides, string alias, Dictionary<int, T> set)
        {
            if (set.Count == 0) overrides.Remove(alias);
            else overrides[alias] = set;
        }

        /// <summary>
        /// Keeps each ideal-gas editor's changes as the component's override (the polynomial
        /// stays as it was). Throws ArgumentException, keeping nothing, when one is not valid.
        /// </summary>
        public void CommitIdealHeatCapacityOverrides()
        {
            var changes = IdealHeatCapacityComponents.Select(editor => (editor.Component, Override: editor.GetOverride())).ToList();
            foreach (var (alias, change) in changes)
                if (change != null && !IdealHeatCapacityComponent.ValidOverrideShape(change))
                    throw new ArgumentException("The ideal gas heat capacity of " + alias
                        + " needs finite values for every constant and term of the selected model.");
            foreach (var (alias, change) in changes)
            {
                if (change == null) IdealHeatCapacityOverrides.Remove(alias);
                else IdealHeatCapacityOverrides[alias] = change;
            }
        }

        /// <summary>
        /// Drops every component override; a loaded feed is reloaded and the tables filled again
        /// with the DLL's own values.
        /// </summary>
        public void ClearComponentAttributeOverrides()
        {
            ComponentPropertyOverrides.Clear();
            ComponentFlagOverrides.Clear();
            IdealHeatCapacityOverrides.Clear();
            if (FeedLoaded)
            {
                FeedLoaded = false;
                PopulateComponentTables();
            }
        }

        /// <summary>
        /// Writes the overrides of the mixture's components into the DLL, which holds the feed:
        /// properties, flags, ideal-gas heat capacities, then the binary parameters (whose DLL
        /// values are read first). Gives the first non-zero DLL status; an ideal-gas override the
        /// DLL refuses throws ArgumentException.
        /// </summary>
        internal int SetDllOverrides()
        {
            foreach (var component in Items)
            {
                int position = component.DllIndex, status = 0;
                if (ComponentPropertyOverrides.TryGetValue(component.Alias, out var properties))
                    foreach (var item in properties.Values)
                    {
                        int attribute = item.PropertyIndex;
                        double value = item.OverrideValue;
                        Subroutine.tf_set_component_property_c(ref attribute, ref position, ref value, ref status);
                        if (status != 0) return status;
                    }
                if (ComponentFlagOverrides.TryGetValue(component.Alias, out var flags))
                    foreach (var item in flags.Values)
                    {
                        int attribute = item.FlagIndex, value = item.OverrideValue ? 1 : 0;
                        Subroutine.tf_set_component_flag_c(ref attribute, ref position, ref value, ref status);
                        if (status != 0) return status;
                    }
                if (IdealHeatCapacityOverrides.TryGetValue(component.Alias, out var ideal))
                    IdealHeatCapacityComponent.Apply(position, ideal);
            }
            foreach (var table in BipTables) table.ReadDefaults();
            HelmholtzBinary.ReadDefaults();
            RefreshBinaryAttributes();
            foreach (var error in BipTables.Select(table => table.SetDllOverrides()).Append(HelmholtzBinary.SetDllOverrides()))
                if (error != 0) return error;
            return 0;
        }

        /// <summary>
        /// Lists the sources of the models in use for the model sources window: the mixture's
        /// models, the fluid, solid and ideal-gas heat capacity model of each component and the
        /// fluid model of each pair.
        /// </summary>
        public void RefreshModelSources()
        {
            var models = calculator.UserModels;
            ModelSource Source(string name) => modelSourceKeys.TryGetValue(name, out var key) ? SourceCatalogue.Find(key) : null;
            PopulateComponentTables();
            foreach (var ideal in IdealHeatCapacityComponents)
                if (Source(ideal.ModelName) is ModelSource source) ideal.Sources.Add(source);
            MixtureModelSources.Items.Clear();
            foreach (var (property, value) in new[] { ("Fluid model", models.FluidModel.Name), ("Mixing rule", models.MixingRuleModel.Name),
                ("Solid model", models.SolidModel.Name), ("Hydrate model", models.HydrateModel.Name), ("Transport model", models.TransportModel.Name) })
                if (Source(value) is ModelSource source) MixtureModelSources.Items.Add(new MixtureModelSource(property, value, source));
            ComponentFluidModelSources.Items.Clear();
            ComponentSolidModelSources.Items.Clear();
            BinaryModelSources.Items.Clear();
            foreach (var component in Items)
            {
                if (Source(models.FluidModel.Name) is ModelSource fluid) ComponentFluidModelSources.Items.Add(new ComponentModelSource(component.Alias, fluid));
                if (Source(models.SolidModel.Name) is ModelSource solid) ComponentSolidModelSources.Items.Add(new ComponentModelSource(component.Alias, solid));
            }
            if (Source(models.FluidModel.Name) is ModelSource binary)
                foreach (var row in CubicBipVle.Items) BinaryModelSources.Items.Add(new BinaryModelSource(row.Component1, row.Component2, binary));
        }
    }
}
