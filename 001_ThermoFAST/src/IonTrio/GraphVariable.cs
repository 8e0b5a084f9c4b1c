/*
 * The properties of an ion trio as variables of a graph: ionic strength and the ion molalities along
 * the horizontal axis, the activity coefficients and the solution properties up the vertical one.
 * Each variable exists once, as a static member, and gives its label from the symbols of the ions
 * and electrolytes of the calculator's composition, e.g. "γ±(NaCl)" or "Mean activity coefficient of
 * NaCl", with its unit where it has one.
 */
using System.Collections.Generic;
using ThermoFAST.Physical;

namespace ThermoFAST.IonTrio
{
    /// <summary>
    /// One property of an ion trio shown on a graph axis.
    /// </summary>
    public class GraphVariable
    {
        private readonly string text, symbol;
        private readonly Unit unit;

        public static GraphVariable IonicStrength { get; } = new GraphVariable(PropertyId.IonicStrength, "Ionic strength", "I", Unit.MolesPerKilogramWater);
        public static GraphVariable Molality1 { get; } = new GraphVariable(PropertyId.Ion1Molality, "Molality of {0}", "m", Unit.MolesPerKilogramWater);
        public static GraphVariable Molality2 { get; } = new GraphVariable(PropertyId.Ion2Molality, "Molality of {0}", "m", Unit.MolesPerKilogramWater);
        public static GraphVariable Molality3 { get; } = new GraphVariable(PropertyId.Ion3Molality, "Molality of {0}", "m", Unit.MolesPerKilogramWater);
        public static GraphVariable Siac1 { get; } = new GraphVariable(PropertyId.Ion1ActivityCoefficient, "Activity coefficient of {0}", "γ");
        public static GraphVariable Siac2 { get; } = new GraphVariable(PropertyId.Ion2ActivityCoefficient, "Activity coefficient of {0}", "γ");
        public static GraphVariable Siac3 { get; } = new GraphVariable(PropertyId.Ion3ActivityCoefficient, "Activity coefficient of {0}", "γ");
        public static GraphVariable Gamma1 { get; } = new GraphVariable(PropertyId.Electrolyte1MeanActivity, "Mean activity coefficient of {0}", "γ±");
        public static GraphVariable Gamma2 { get; } = new GraphVariable(PropertyId.Electrolyte2MeanActivity, "Mean activity coefficient of {0}", "γ±");
        public static GraphVariable OsmoticCoefficient { get; } = new GraphVariable(PropertyId.OsmoticCoefficient, "Osmotic coefficient", "φ");
        public static GraphVariable WaterActivity { get; } = new GraphVariable(PropertyId.WaterActivity, "Water activity", "a_w");
        public static GraphVariable ExcessGibbsEnergy { get; } = new GraphVariable(PropertyId.ExcessGibbsEnergy, "Excess Gibbs energy", "Gᵉˣ", Unit.JoulesPerKilogramWater);

        /// <summary>The choices for the horizontal axis.</summary>
        public static IReadOnlyList<GraphVariable> IndependentVariables { get; } = new[] { IonicStrength, Molality1, Molality2, Molality3 };

        /// <summary>The choices for the vertical axis.</summary>
        public static IReadOnlyList<GraphVariable> DependentVariables { get; } =
            new[] { Siac1, Siac2, Siac3, Gamma1, Gamma2, OsmoticCoefficient, WaterActivity, ExcessGibbsEnergy };

        private GraphVariable(PropertyId propertyId, string text, string symbol, Unit unit = null)
        {
            PropertyId = propertyId;
            this.text = text;
            this.symbol = symbol;
            this.unit = unit;
            Name = string.Format(text, propertyId >= PropertyId.Electrolyte1MeanActivity ? "electrolyte " + Index : "ion " + Index);
        }

        /// <summary>The property this variable shows.</summary>
        public PropertyId PropertyId { get; }

        /// <summary>The name without the composition's symbols, e.g. "Molality of ion 1".</summary>
        public string Name { get; }

        /// <summary>Unit of the values, or null for a pure number.</summary>
        internal Unit Unit => unit;

        /// <summary>Every variable, in PropertyId order.</summary>
        internal static IEnumerable<GraphVariable> All => System.Linq.Enumerable.Concat(IndependentVariables, DependentVariables);

        /// <summary>
        /// The label with the calculator's ion or electrolyte symbol: its symbol, e.g. "m(Na+1)",
        /// when useSymbol is true, else its words, e.g. "Molality of Na+1".
        /// </summary>
        public string GetLabel(Calculator calculator, bool useSymbol)
        {
            string component = Index switch
            {
                0 => "",
                1 => PropertyId == PropertyId.Electrolyte1MeanActivity ? calculator.Electrolyte1Symbol : calculator.Ion1Symbol,
                2 => PropertyId == PropertyId.Electrolyte2MeanActivity ? calculator.Electrolyte2Symbol : calculator.Ion2Symbol,
                _ => calculator.Ion3Symbol
            };
            if (!useSymbol)
                return string.Format(text, component);
            string subscript = symbol == "γ" ? ActivitySubscript(PropertyId, calculator) : "";
            return symbol + subscript + (Index == 0 ? "" : "(" + component + ")");
        }

        /// <summary>The label followed by " / unit" where the variable has a unit.</summary>
        public string GetLabelWithUnit(Calculator calculator, bool useSymbol) =>
            GetLabel(calculator, useSymbol) + (unit == null ? "" : " / " + unit.ShortName);

        /// <summary>
        /// Subscript of a single-ion activity coefficient: "+" for a cation, "−" for an anion, empty
        /// while the composition has no such ion.
        /// </summary>
        public static string ActivitySubscript(PropertyId propertyId, Calculator calculator)
        {
            var ions = calculator.Composition.TrioIons;
            int index = propertyId - PropertyId.Ion1ActivityCoefficient;
            if (index < 0 || index >= ions.Count)
                return "";
            return ions[index].Charge > 0 ? "+" : "−";
        }

        public override string ToString() => Name;

        /// <summary>1, 2 or 3 for a property of one ion or electrolyte, 0 for the solution's own.</summary>
        private int Index => PropertyId switch
        {
            PropertyId.Ion1Molality or PropertyId.Ion1ActivityCoefficient or PropertyId.Electrolyte1MeanActivity => 1,
            PropertyId.Ion2Molality or PropertyId.Ion2ActivityCoefficient or PropertyId.Electrolyte2MeanActivity => 2,
            PropertyId.Ion3Molality or PropertyId.Ion3ActivityCoefficient => 3,
            _ => 0
        };
    }
}
