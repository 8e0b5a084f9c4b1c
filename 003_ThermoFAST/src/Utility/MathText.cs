/*
 * Ready-made column and axis headers built with MathTextBuilder: a symbol, optionally indexed,
 * optionally a residual (Δ), followed by " / unit" when a unit is given.
 */
using System.Windows.Controls;
using ThermoFAST.Physical;

namespace ThermoFAST.Utility
{
    /// <summary>
    /// Headers such as "T_i / K" or "Δx_2,i / mol mol⁻¹" as text blocks.
    /// </summary>
    public static class MathText
    {
        /// <summary>An italic symbol alone, e.g. i.</summary>
        public static TextBlock Symbol(string symbol) => Build("", symbol, null, null);

        /// <summary>A symbol with an italic index, e.g. T_i, with the unit when one is given.</summary>
        public static TextBlock SymbolIndexed(string symbol, string index, Unit unit = null) => Build("", symbol, index, unit);

        /// <summary>A symbol with a component number and an italic index, e.g. x_1,i.</summary>
        public static TextBlock SymbolDoubleIndexed(string symbol, int component, string index, Unit unit = null) => Build("", symbol, component + "," + index, unit);

        /// <summary>The residual of an indexed symbol, e.g. ΔT_i.</summary>
        public static TextBlock DeltaSymbolIndexed(string symbol, string index, Unit unit = null) => Build("Δ", symbol, index, unit);

        /// <summary>The residual of a double-indexed symbol, e.g. Δx_2,i.</summary>
        public static TextBlock DeltaSymbolDoubleIndexed(string symbol, int component, string index, Unit unit = null) => Build("Δ", symbol, component + "," + index, unit);

        private static TextBlock Build(string prefix, string symbol, string index, Unit unit)
        {
            var builder = new MathTextBuilder();
            if (prefix.Length > 0)
                builder.AddText(prefix);
            builder.AddSymbol(symbol);
            if (index != null)
                builder.AddSubscriptSymbol(index);
            if (unit != null)
                builder.AddUnit(unit);
            return builder.ToTextBlock();
        }
    }
}
