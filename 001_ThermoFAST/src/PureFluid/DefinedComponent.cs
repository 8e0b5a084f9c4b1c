/*
 * The built-in components that stand for one PINA type (paraffin P, isoparaffin I, naphthene N,
 * aromatic A) at one carbon number, so that a pseudocomponent's PINA split can be turned into
 * defined components. Ids read "C<carbon number><type>", e.g. "C7P".
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.PureFluid
{
    /// <summary>
    /// A built-in component defined for a carbon number and PINA type.
    /// </summary>
    public class DefinedComponent
    {
        /// <summary>The n-alkanes from C6 to C40, by carbon number less six.</summary>
        private static readonly string[] alkanes =
        {
            "Hexane", "Heptane", "Octane", "Nonane", "Decane", "Undecane", "Dodecane", "Tridecane", "Tetradecane",
            "Pentadecane", "Hexadecane", "Heptadecane", "Octadecane", "Nonadecane", "Eicosane", "Heneicosane",
            "Docosane", "Tricosane", "Tetracosane", "Pentacosane", "Hexacosane", "Heptacosane", "Octacosane",
            "Nonacosane", "Triacontane", "Hentriacontane", "Dotriacontane", "Tritriacontane", "Tetratriacontane",
            "Pentatriacontane", "Hexatriacontane", "Heptatriacontane", "Octatriacontane", "Nonatriacontane", "Tetracontane"
        };

        private static readonly IReadOnlyList<DefinedComponent> items = alkanes
            .Select((name, i) => new DefinedComponent($"C{i + 6}P", "n-" + name))
            .Append(new DefinedComponent("C6A", "Benzene")).ToList();

        /// <summary>The id, e.g. "C7P".</summary>
        public string Id { get; }

        /// <summary>The name of the component in the all-pure-components set.</summary>
        public string Name { get; }

        private DefinedComponent(string id, string name)
        {
            Id = id;
            Name = name;
        }

        /// <summary>
        /// The component defined for this id, ignoring case, or null if none is.
        /// </summary>
        public static DefinedComponent FromId(string id)
        {
            return items.FirstOrDefault(item => string.Equals(item.Id, id, StringComparison.OrdinalIgnoreCase));
        }

        public override string ToString() => Name;
    }
}
