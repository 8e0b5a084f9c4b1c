/*
 * The symbol of a component property row as a text block, e.g. T_c for the critical temperature
 * or Δh_fus for the enthalpy of fusion, for the symbol column of the component property grids.
 * Symbols are chosen by the row's DLL attribute id.
 */
using System.Collections.Generic;
using ThermoFAST.ComponentAttributes;

namespace ThermoFAST.Utility
{
    /// <summary>
    /// Builds the symbol shown beside each component property.
    /// </summary>
    public static class ComponentPropertySymbolFactory
    {
        /// <summary>Prefix (Δ or none), italic symbol and upright subscript by attribute id.</summary>
        private static readonly Dictionary<int, (string Prefix, string Symbol, string Subscript)> symbols =
            new Dictionary<int, (string, string, string)>
            {
                [1] = ("", "T", "c"), [2] = ("", "p", "c"), [3] = ("", "ρ", "c"), [4] = ("", "ω", null),
                [5] = ("", "M", null), [6] = ("", "M", "abs"), [7] = ("", "T", "tp"), [8] = ("", "p", "tp"),
                [9] = ("", "T", "b"), [10] = ("", "T", "m"), [15] = ("", "ε/k", null), [16] = ("", "σ", null),
                [12] = ("Δ", "h", "fus"), [13] = ("Δ", "c", "p,fus"), [14] = ("Δ", "v", "fus"),
                [18] = ("", "T", "ss1"), [19] = ("Δ", "h", "ss1"), [20] = ("", "T", "ss2"), [21] = ("Δ", "h", "ss2"),
                [22] = ("", "T", "ss3"), [23] = ("Δ", "h", "ss3"), [24] = ("", "T", "ss4"), [25] = ("Δ", "h", "ss4"),
                [27] = ("", "A", "S"), [28] = ("", "B", "S"), [29] = ("", "A", "L,sI"), [30] = ("", "B", "L,sI"),
                [31] = ("", "A", "L,sII"), [32] = ("", "B", "L,sII")
            };

        /// <summary>
        /// The row's symbol as a text block, or null (an empty cell) for a property without one.
        /// </summary>
        public static object Build(ComponentPropertyRow row)
        {
            if (!symbols.TryGetValue(row.PropertyIndex, out var symbol))
                return null;
            var builder = new MathTextBuilder();
            if (symbol.Prefix.Length > 0)
                builder.AddText(symbol.Prefix);
            builder.AddSymbol(symbol.Symbol);
            if (symbol.Subscript != null)
                builder.AddSubscriptText(symbol.Subscript);
            return builder.ToTextBlock();
        }
    }
}
