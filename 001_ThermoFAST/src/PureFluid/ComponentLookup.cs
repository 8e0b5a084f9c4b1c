/*
 * Finds built-in components by a whole name or synonym, chemical formula or CAS registry number,
 * for the component lookup window. Each search returns the matches keyed by the synonym matched
 * (name search) or by the component's name.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.PureFluid
{
    /// <summary>
    /// Searches of the built-in components.
    /// </summary>
    public static class ComponentLookup
    {
        /// <summary>
        /// Components whose name or one of whose synonyms is the text, keyed by the name or
        /// synonym matched (by the name where two components share that synonym).
        /// </summary>
        public static Dictionary<string, BuiltinComponent> BySynonym(string text, bool caseSensitive)
        {
            var comparison = caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            var matches = new Dictionary<string, BuiltinComponent>();
            foreach (var component in BuiltinComponentSet.AllPureComponents.Items)
            {
                var synonym = new[] { component.Name }.Concat(component.Synonyms)
                    .FirstOrDefault(name => string.Equals(name, text, comparison));
                if (synonym != null)
                    matches[matches.ContainsKey(synonym) ? component.Name : synonym] = component;
            }
            return matches;
        }

        /// <summary>
        /// Components of this chemical formula, keyed by name.
        /// </summary>
        public static Dictionary<string, BuiltinComponent> ByFormula(string text, bool caseSensitive)
        {
            return Find(component => component.ChemicalFormula, text, caseSensitive);
        }

        /// <summary>
        /// Components of this CAS registry number, keyed by name.
        /// </summary>
        public static Dictionary<string, BuiltinComponent> ByCasRegistryNumber(string text, bool caseSensitive)
        {
            return Find(component => component.CasRegistryNumber, text, caseSensitive);
        }

        private static Dictionary<string, BuiltinComponent> Find(Func<Component, string> value, string text, bool caseSensitive)
        {
            var comparison = caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            return BuiltinComponentSet.AllPureComponents.Items
                .Where(component => string.Equals(value(component)?.Trim(), text, comparison))
                .ToDictionary(component => component.Name);
        }
    }
}
