/*
 * Defines closed sets of tuning choices: tuned variables, algorithms, data types and objective
 * functions. Each set is a class with a private constructor and static readonly instances, so the
 * only instances are the ones declared here, and callers such as VleDataTable can compare them by
 * reference. Each class exposes static lists of its instances, and ToString returns the display
 * name. The lists are declared after the instances because static field initialisers run in
 * textual order.
 */
namespace ThermoFAST.Tuning
{
    /// <summary>
    /// Each value pairs a display name with an acronym, a numeric Id and a long description.
    /// </summary>
    public class TuningVariable
    {
        public string Name { get; set; }
        public string Acronym { get; set; }
        public int Id { get; set; }
        public string Description { get; set; }
        /// <summary>
        /// Wraps the description in parentheses for display.
        /// </summary>
        public string DescriptionInParens => "(" + Description + ")";

        /// <summary>
        /// The constructor is private, so new variables can only be added as static fields in this
        /// class.
        /// </summary>
        private TuningVariable(int id, string name, string acronym, string description) { Name = name; Acronym = acronym; Id = id; Description = description; }

        public override string ToString() => Name;

        // SSE PROPERTIES
        public static readonly TuningVariable SolidFormationTemperature = new TuningVariable(0, "Solid Formation Temperature", "SFT", "Tune to solid formation temperature at given pressure and composition");
        /// <summary>
        /// This has Id 1, and the VLE variables continue at 3, so no instance uses Id 2.
        /// </summary>
        public static readonly TuningVariable Solubility = new TuningVariable(1, "Solubility (Component 2 in Component 1)", "SLB", "Tune to solubility of component 2 in component 1 at given pressure and temperature");

        // OTHER VLE PROPERTIES
        public static readonly TuningVariable LiquidFractionComponent1 = new TuningVariable(3, "Liquid Fraction, Component 1", "LF1", "Tune to component 1 liquid fraction at given pressure and temperature");
        /// <summary>
        /// When this variable or VapourFractionComponent2 is selected, VleDataTable reads
        /// six-column rows as component-2 fractions.
        /// </summary>
        public static readonly TuningVariable LiquidFractionComponent2 = new TuningVariable(4, "Liquid Fraction, Component 2", "LF2", "Tune to component 2 liquid fraction at given pressure and temperature");
        public static readonly TuningVariable VapourFractionComponent1 = new TuningVariable(5, "Vapour Fraction, Component 1", "VF1", "Tune to component 1 vapour fraction at given pressure and temperature");
        public static readonly TuningVariable VapourFractionComponent2 = new TuningVariable(6, "Vapour Fraction, Component 2", "VF2", "Tune to component 2 vapour fraction at given pressure and temperature");
        /// <summary>
        /// When either combined variable is selected, VleDataTable.PopulateFromString keeps only
        /// nine-column rows.
        /// </summary>
        public static readonly TuningVariable LiquidAndVapourFractionsComponent1 = new TuningVariable(7, "Liquid and Vapour Fractions, Component 1", "LVF1", "Tune to component 1 liquid and vapour fractions at given pressure and temperature");
        public static readonly TuningVariable LiquidAndVapourFractionsComponent2 = new TuningVariable(8, "Liquid and Vapour Fractions, Component 2", "LVF2", "Tune to component 2 liquid and vapour fractions at given pressure and temperature");

        /// <summary>
        /// Moving this list above the instances would fill it with nulls, because static
        /// initialisers run in order.
        /// </summary>
        public static System.Collections.Generic.List<TuningVariable> SfeTuningVariables { get; } = new System.Collections.Generic.List<TuningVariable>()
        {
            SolidFormationTemperature,
            Solubility
        };

        /// <summary>
        /// Together with SfeTuningVariables, this covers all eight instances: two for SFE and six
        /// for VLE.
        /// </summary>
        public static System.Collections.Generic.List<TuningVariable> VleTuningVariables { get; } = new System.Collections.Generic.List<TuningVariable>()
        {
            LiquidFractionComponent1,
            LiquidFractionComponent2,
            VapourFractionComponent1,
            VapourFractionComponent2,
            LiquidAndVapourFractionsComponent1,
            LiquidAndVapourFractionsComponent2

        };
    }

    /// <summary>
    /// Uses the same closed-set pattern with a private constructor.
    /// </summary>
    public class TuningAlgorithm
    {
        public string Name { get; set; }
        public int Id { get; set; }

        private TuningAlgorithm(int id, string name) { Name = name; Id = id; }

        public override string ToString() => Name;

        // ALGORITHMS
        public static readonly TuningAlgorithm GridSearch = new TuningAlgorithm(0, "Grid Search");


        /// <summary>
        /// GridSearch is the only algorithm listed.
        /// </summary>
        public static System.Collections.Generic.List<TuningAlgorithm> Items { get; } = new System.Collections.Generic.List<TuningAlgorithm>()
        {
            GridSearch
        };
    }
}

namespace ThermoFAST.Tuning
{
    /// <summary>
    /// Closed set of the kinds of measurement data a parameter is tuned to, with the same
    /// private-constructor pattern; the acronym names the equation images.
    /// </summary>
    public class DataType
    {
        /// <summary>
        /// These properties are get-only, unlike TuningVariable's, so the shared instances cannot
        /// be altered after construction.
        /// </summary>
        public string Name { get; }
        public string Acronym { get; }
        public string Description { get; }

        private DataType(string name, string acronym, string description) { Name = name; Acronym = acronym; Description = description; }

        public override string ToString() => Name;

        public static readonly DataType SolidFluidEquilibrium = new DataType("Solid-Fluid Equilibrium", "SFE",
            "Measurements of solid formation: the temperature at which component 2 starts to freeze out of a fluid of given pressure and composition, or the solubility of solid component 2 in component 1 at given pressure and temperature. Tunes the cubic BIP used for solid-fluid equilibrium.");
        public static readonly DataType VapourLiquidEquilibrium = new DataType("Vapour-Liquid Equilibrium", "VLE",
            "Measurements of coexisting vapour and liquid: the phase compositions at given pressure, temperature and overall composition. Tunes the cubic BIP used for vapour-liquid equilibrium.");

        /// <summary>
        /// Lists both data types in declaration order.
        /// </summary>
        public static System.Collections.Generic.List<DataType> Items { get; } = new System.Collections.Generic.List<DataType>()
        {
            SolidFluidEquilibrium,
            VapourLiquidEquilibrium
        };
    }

    /// <summary>
    /// Closed set of objective functions the grid search minimises, with the same
    /// private-constructor pattern; the acronym labels results and names the equation images.
    /// </summary>
    public class ObjectiveFunctionType
    {
        /// <summary>
        /// These properties are also get-only, so each objective function's name and acronym stay
        /// fixed.
        /// </summary>
        public string Name { get; }
        public string Acronym { get; }
        public string Description { get; }

        private ObjectiveFunctionType(string name, string acronym, string description) { Name = name; Acronym = acronym; Description = description; }

        public override string ToString() => Name;

        public static readonly ObjectiveFunctionType SumOfSquaredDeviations = new ObjectiveFunctionType("Sum of Squared Deviations", "SSD",
            "Weighted sum of the squared differences between calculated and measured values.");
        public static readonly ObjectiveFunctionType SumOfFractionalSquaredDeviations = new ObjectiveFunctionType("Sum of Fractional Squared Deviations", "SFSD",
            "Weighted sum of the squared differences between calculated and measured values, relative to the measured values.");
        public static readonly ObjectiveFunctionType SumOfAbsoluteDeviations = new ObjectiveFunctionType("Sum of Absolute Deviations", "SAD",
            "Weighted sum of the absolute differences between calculated and measured values.");
        public static readonly ObjectiveFunctionType SumOfFractionalAbsoluteDeviations = new ObjectiveFunctionType("Sum of Fractional Absolute Deviations", "SFAD",
            "Weighted sum of the absolute differences between calculated and measured values, relative to the measured values.");

        /// <summary>
        /// Lists all four objective functions in declaration order.
        /// </summary>
        public static System.Collections.Generic.List<ObjectiveFunctionType> Items { get; } = new System.Collections.Generic.List<ObjectiveFunctionType>()
        {
            SumOfSquaredDeviations,
            SumOfFractionalSquaredDeviations,
            SumOfAbsoluteDeviations,
            SumOfFractionalAbsoluteDeviations
        };
    }
}
