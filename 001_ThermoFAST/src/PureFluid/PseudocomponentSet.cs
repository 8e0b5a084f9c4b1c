/*
 * A saved set of pseudocomponents. It is kept as a tab-separated text file, <set>.txt, in
 * TFCalculator.PseudocomponentSetsDirectory: a header line, then one line per pseudocomponent
 * with its name, type, inputs, estimated properties, solid formation model and PINA split, numbers
 * in the invariant culture and NaN where unknown. The file name is the set's name.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace ThermoFAST.PureFluid
{
    /// <summary>
    /// A set of pseudocomponents.
    /// </summary>
    public class PseudocomponentSet : IComponentSet<Pseudocomponent>, IAddComponent<Pseudocomponent>
    {
        private static readonly string[] columns =
        {
            "Name", "Type", "Mole Fraction", "Molar Mass", "Specific Gravity", "Carbon Number",
            "Tc", "Pc", "Acentric Factor", "Critical Density", "Boiling Point", "Melting Point",
            "Enthalpy of Fusion", "Cp of Fusion", "Volume of Fusion", "Solid Formation",
            "Paraffin", "Isoparaffin", "Naphthene", "Aromatic"
        };

        private readonly List<Pseudocomponent> items = new List<Pseudocomponent>();

        public int TypeIndex { get; set; }

        public string Name { get; set; }

        public string DisplayName => Name;

        public string TypeIndexSuffix => "";

        public IReadOnlyList<Pseudocomponent> Items => items;

        /// <summary>
        /// Builds an empty set.
        /// </summary>
        public PseudocomponentSet(string name)
        {
            Name = name;
        }

        public void Add(Pseudocomponent item) => items.Add(item);

        /// <summary>
        /// The pseudocomponent of this name, ignoring case, or null.
        /// </summary>
        public Component FromName(string name)
        {
            return items.FirstOrDefault(item => string.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Writes the set's file, creating the folder if needed.
        /// </summary>
        public void Save(string path)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path)));
            var lines = new List<string> { string.Join("\t", columns) };
            foreach (var c in items)
            {
                lines.Add(string.Join("\t", c.Name, c.Type.Name, Format(c.MoleFraction), Format(c.MolarMass),
                    Format(c.SpecificGravity), Format(c.SingleCarbonNumber), Format(c.CriticalTemperature),
                    Format(c.CriticalPressure), Format(c.AcentricFactor), Format(c.CriticalDensity),
                    Format(c.BoilingPoint), Format(c.MeltingPoint), Format(c.EnthalpyOfFusion),
                    Format(c.DeltaCpOfFusion), Format(c.DeltaVOfFusion), c.SolidFormationName,
                    Format(c.ParaffinMoleFraction), Format(c.IsoParaffinMoleFraction),
                    Format(c.NaphtheneMoleFraction), Format(c.AromaticMoleFraction)));
            }
            File.WriteAllLines(path, lines);
        }

        /// <summary>
        /// Reads a set's file; the set takes the file's name. Blank lines are skipped; a line
        /// of another shape throws FormatException.
        /// </summary>
        public static PseudocomponentSet Load(string path)
        {
            var set = new PseudocomponentSet(Path.GetFileNameWithoutExtension(path));
            foreach (var line in File.ReadLines(path).Skip(1).Where(line => !string.IsNullOrWhiteSpace(line)))
            {
                var v = line.Split('\t');
                var type = v.Length == columns.Length ? PseudocomponentType.FromName(v[1]) : null;
                if (type == null)
                    throw new FormatException($"\"{path}\" holds a line that is not a pseudocomponent: {line}");
                set.Add(new Pseudocomponent(set, v[0], type, Parse(v[2]), Parse(v[3]), Parse(v[4]), Parse(v[5]),
                    Parse(v[6]), Parse(v[7]), Parse(v[8]), Parse(v[9]), Parse(v[10]), Parse(v[11]), Parse(v[12]),
                    Parse(v[13]), Parse(v[14]), v[15], Parse(v[16]), Parse(v[17]), Parse(v[18]), Parse(v[19])));
            }
            return set;
        }

        public override string ToString() => Name;

        private static string Format(double value) => value.ToString("R", CultureInfo.InvariantCulture);

        private static double Parse(string text) => double.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture);
    }
}
