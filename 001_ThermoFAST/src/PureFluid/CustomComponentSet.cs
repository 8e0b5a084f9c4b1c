/*
 * A component set the user defines: its components, in order, and the cubic equation of state's
 * VLE and SFE interaction parameters between them. It is kept as one JSON file per set in
 * TFCalculator.CustomComponentSetsDirectory; NaN marks an unknown value in the file as in memory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;
using ThermoFAST.Bip;

namespace ThermoFAST.PureFluid
{
    /// <summary>
    /// A set of user-defined components with their pair interaction parameters.
    /// </summary>
    public class CustomComponentSet : IComponentSet<CustomComponent>, IAddComponent<CustomComponent>
    {
        private static readonly JsonSerializerOptions jsonOptions = new JsonSerializerOptions
        {
            NumberHandling = JsonNumberHandling.AllowNamedFloatingPointLiterals,
            WriteIndented = true
        };

        private readonly List<CustomComponent> items = new List<CustomComponent>();

        /// <summary>The calculator whose registry holds this set.</summary>
        public TFCalculator Calculator { get; }

        public int TypeIndex { get; set; }

        public string Name { get; set; }

        public string DisplayName => Name;

        public string TypeIndexSuffix => "";

        public IReadOnlyList<CustomComponent> Items => items;

        /// <summary>Cubic equation of state kij for vapour-liquid equilibria.</summary>
        public BipPairTable CubicBipVle { get; } = new BipPairTable();

        /// <summary>Cubic equation of state kij for solid-fluid equilibria.</summary>
        public BipPairTable CubicBipSfe { get; } = new BipPairTable();

        /// <summary>
        /// Builds an empty set.
        /// </summary>
        public CustomComponentSet(TFCalculator calculator, string name)
        {
            Calculator = calculator;
            Name = name;
        }

        public void Add(CustomComponent item) => items.Add(item);

        /// <summary>
        /// Removes every component and pair parameter.
        /// </summary>
        public void Clear()
        {
            items.Clear();
            CubicBipVle.Clear();
            CubicBipSfe.Clear();
        }

        /// <summary>
        /// The component of this name, ignoring case, or null.
        /// </summary>
        public Component FromName(string name)
        {
            return items.FirstOrDefault(item => string.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Writes the set as JSON, creating the folder if needed.
        /// </summary>
        public void Save(string path)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path)));
            var data = new SetData
            {
                Name = Name,
                Components = items.Select(item => new ComponentData
                {
                    Name = item.Name,
                    Properties = item.DllPropertyArray(),
                    PolynomialHeatCapacityCoefficients = item.PolynomialHeatCapacityCoefficients,
                    OptionalProperties = CustomComponent.OptionalPropertyIndices.ToDictionary(index => index, item.GetOptionalProperty),
                    IupacName = item.IupacName,
                    CasRegistryNumber = item.CasRegistryNumber,
                    ChemicalFormula = item.ChemicalFormula,
                    CarbonNumber = item.CarbonNumber,
                    HydrogenNumber = item.HydrogenNumber
                }).ToList(),
                CubicBipVle = ToPairData(CubicBipVle),
                CubicBipSfe = ToPairData(CubicBipSfe)
            };
            File.WriteAllText(path, JsonSerializer.Serialize(data, jsonOptions));
        }

        /// <summary>
        /// Reads a set written by <see cref="Save"/>. A file without a name takes its file name.
        /// </summary>
        public static CustomComponentSet Load(TFCalculator calculator, string path)
        {
            var data = JsonSerializer.Deserialize<SetData>(File.ReadAllText(path), jsonOptions);
            var set = new CustomComponentSet(calculator, data.Name ?? Path.GetFileNameWithoutExtension(path));
            foreach (var item in data.Components)
            {
                var component = CustomComponent.FromDllPropertyArray(set, item.Name, item.Properties, item.PolynomialHeatCapacityCoefficients);
                foreach (var optional in item.OptionalProperties)
                    component.SetOptionalProperty(optional.Key, optional.Value);
                component.IupacName = item.IupacName ?? "";
                component.CasRegistryNumber = item.CasRegistryNumber ?? "";
                component.ChemicalFormula = item.ChemicalFormula ?? "";
                component.CarbonNumber = item.CarbonNumber ?? "";
                component.HydrogenNumber = item.HydrogenNumber ?? "";
                set.Add(component);
            }
            FromPairData(set, set.CubicBipVle, data.CubicBipVle);
            FromPairData(set, set.CubicBipSfe, data.CubicBipSfe);
            return set;
        }

        public override string ToString() => Name;

        private static List<PairData> ToPairData(BipPairTable table)
        {
            return table.Items.Select(pair => new PairData
            {
                Component1 = pair.Key.Item1.Name,
                Component2 = pair.Key.Item2.Name,
                Coefficients = pair.Value.ToArray()
            }).ToList();
        }

        private static void FromPairData(CustomComponentSet set, BipPairTable table, List<PairData> pairs)
        {
            foreach (var pair in pairs)
            {
                var c = pair.Coefficients;
                table.Add(set.FromName(pair.Component1), set.FromName(pair.Component2), new BipCoefficients(c[0], c[1], c[2], c[3]));
            }
        }

        /// <summary>The set as its JSON file holds it.</summary>
        private class SetData
        {
            public string Name { get; set; }
            public List<ComponentData> Components { get; set; } = new List<ComponentData>();
            public List<PairData> CubicBipVle { get; set; } = new List<PairData>();
            public List<PairData> CubicBipSfe { get; set; } = new List<PairData>();
        }

        /// <summary>One component: the 17 engine constants of CustomComponent.DllPropertyArray and the rest.</summary>
        private class ComponentData
        {
            public string Name { get; set; }
            public double[] Properties { get; set; }
            public double[] PolynomialHeatCapacityCoefficients { get; set; }
            public Dictionary<int, double> OptionalProperties { get; set; } = new Dictionary<int, double>();
            public string IupacName { get; set; }
            public string CasRegistryNumber { get; set; }
            public string ChemicalFormula { get; set; }
            public string CarbonNumber { get; set; }
            public string HydrogenNumber { get; set; }
        }

        /// <summary>One pair's coefficients, by component name.</summary>
        private class PairData
        {
            public string Component1 { get; set; }
            public string Component2 { get; set; }
            public double[] Coefficients { get; set; }
        }
    }
}
