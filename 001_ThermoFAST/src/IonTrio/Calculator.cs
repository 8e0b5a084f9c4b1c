/*
 * The ion trio calculator behind the Ion Trio and Ion Trio Curves windows: the properties of an
 * aqueous solution of two or three ions (ionic strength, molalities, single-ion and mean activity
 * coefficients, osmotic coefficient, water activity, excess Gibbs energy) at the composition, and
 * along a curve on which the composition keeps its proportions while its ionic strength runs from a
 * minimum to a maximum over a number of points. RunSingle and Run work on a worker thread and keep
 * their results; UpdateOutputData, on the UI thread, puts them into the bound tables. An incomplete
 * composition or a point count out of range stops a run with InvalidOperationException.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.IonTrio
{
    /// <summary>
    /// Calculates the properties of an ion trio at one composition or along a curve.
    /// </summary>
    public class Calculator
    {
        private readonly TFCalculator controller;
        private List<IonTrioPropertyRow> properties = new List<IonTrioPropertyRow>();
        private List<IonTrioCurveData> curve = new List<IonTrioCurveData>();
        private bool valid;

        /// <summary>Builds the calculator of a controller, whose message queue it reports to.</summary>
        public Calculator(TFCalculator controller)
        {
            this.controller = controller;
            Composition.Changed += (sender, e) => OutputValid = false;
            IonTrioPropertyTable = new IonTrioTable<IonTrioPropertyRow>(() => "Property\tSymbol\tValue\tUnit",
                row => string.Join("\t", row.Name, row.Symbol, Validation.FormatDouble(row.Value), row.Unit));
            IonTrioCurveDataTable = new IonTrioTable<IonTrioCurveData>(
                () => string.Join("\t", GraphVariable.All.Select(variable => variable.GetLabelWithUnit(this, true))),
                row => string.Join("\t", row.Values.Select(value => Validation.FormatDouble(value))));
        }

        /// <summary>The electrolytes or ions and their molalities.</summary>
        public Composition Composition { get; } = new Composition();

        /// <summary>The kind of calculation the composition makes: IsTernary for three ions.</summary>
        public Composition CalculationType => Composition;

        /// <summary>The variable along the curve graph's horizontal axis.</summary>
        public GraphVariable IndependentVariable { get; set; } = GraphVariable.IonicStrength;

        /// <summary>The variable up the curve graph's vertical axis.</summary>
        public GraphVariable DependentVariable { get; set; } = GraphVariable.Gamma1;

        /// <summary>Ionic strength at the start of the curve, mol/kg water.</summary>
        public double MinIonicStrength { get; set; } = 0.01;

        /// <summary>Ionic strength at the end of the curve, mol/kg water.</summary>
        public double MaxIonicStrength { get; set; } = 6;

        /// <summary>Number of points of the curve, 2 to 2000.</summary>
        public int Points { get; set; } = 50;

        /// <summary>True while the tables hold results of the present inputs.</summary>
        public bool OutputValid { get; set; }

        /// <summary>The properties at the composition, from RunSingle.</summary>
        public IonTrioTable<IonTrioPropertyRow> IonTrioPropertyTable { get; }

        /// <summary>The properties along the curve, from Run.</summary>
        public IonTrioTable<IonTrioCurveData> IonTrioCurveDataTable { get; }

        /// <summary>Symbol of the first ion in trio order (the first electrolyte's own ion), e.g. "Na+1".</summary>
        public string Ion1Symbol => IonSymbol(0);

        /// <summary>Symbol of the second ion, the one the electrolytes share.</summary>
        public string Ion2Symbol => IonSymbol(1);

        /// <summary>Symbol of the third ion (the second electrolyte's own ion), empty for two ions.</summary>
        public string Ion3Symbol => IonSymbol(2);

        /// <summary>Formula of the first electrolyte, e.g. "NaCl".</summary>
        public string Electrolyte1Symbol => Composition.ElectrolyteSymbol(1);

        /// <summary>Formula of the second electrolyte, empty for two ions.</summary>
        public string Electrolyte2Symbol => Composition.ElectrolyteSymbol(2);

        /// <summary>
        /// Calculates the properties at the composition.
        /// </summary>
        public void RunSingle()
        {
            CheckComposition();
            curve = new List<IonTrioCurveData>();
            var values = Calculate(Composition.TrioMolalities);
            valid = values != null;
            properties = !valid ? new List<IonTrioPropertyRow>() : GraphVariable.All
                .Where(variable => !double.IsNaN(values[(int)variable.PropertyId]))
                .Select(variable => new IonTrioPropertyRow(variable.PropertyId, variable.GetLabel(this, false), variable.GetLabel(this, true),
                    values[(int)variable.PropertyId], variable.Unit?.ShortName ?? ""))
                .ToList();
        }

        /// <summary>
        /// Calculates the properties at Points compositions of the same proportions whose ionic
        /// strengths run evenly from MinIonicStrength to MaxIonicStrength.
        /// </summary>
        public void Run()
        {
            CheckComposition();
            if (!CurveLimits.IsPointCountValid(Points, 2, 2000))
                throw new InvalidOperationException(CurveLimits.PointCountError(2, "Number of points", 2000));

            properties = new List<IonTrioPropertyRow>();
            curve = new List<IonTrioCurveData>();
            var molalities = Composition.TrioMolalities;
            var ions = Composition.TrioIons;
            double strength = 0.5 * ions.Select((ion, i) => molalities[i] * ion.Charge * ion.Charge).Sum();
            valid = true;
            for (int point = 0; point < Points && valid; point++)
            {
                double target = MinIonicStrength + (MaxIonicStrength - MinIonicStrength) * point / (Points - 1);
                var values = Calculate(molalities.Select(molality => molality * target / strength).ToArray());
                valid = values != null;
                if (valid)
                    curve.Add(new IonTrioCurveData(values));
            }
        }

        /// <summary>
        /// Puts the results of the last run into the tables and sets OutputValid; UI thread.
        /// </summary>
        public void UpdateOutputData()
        {
            IonTrioPropertyTable.SetRows(properties);
            IonTrioCurveDataTable.SetRows(curve);
            OutputValid = valid;
        }

        private void CheckComposition()
        {
            if (!Composition.IsComplete)
                throw new InvalidOperationException("Complete the electrolyte composition before calculating.");
        }

        /// <summary>The twelve properties at the molalities of the trio's ions, or null when the DLL fails.</summary>
        private double[] Calculate(double[] molalities)
        {
            var ids = Composition.TrioIons.Select(ion => ion.Id).ToArray();
            using (DllOperation.Enter())
                return Dll.Wrapper.IonTrioProperties(ids, molalities, out var values, controller.Messages) ? values : null;
        }

        private string IonSymbol(int index)
        {
            var ions = Composition.TrioIons;
            return index < ions.Count ? ions[index].Symbol : "";
        }
    }

    /// <summary>
    /// A table of results bound to a grid; its text is tab-separated, with a header line.
    /// </summary>
    public class IonTrioTable<TRow>
    {
        private readonly Func<string> header;
        private readonly Func<TRow, string> format;

        internal IonTrioTable(Func<string> header, Func<TRow, string> format)
        {
            this.header = header;
            this.format = format;
        }

        /// <summary>The rows.</summary>
        public NativeObservableCollection<TRow> Items { get; } = new NativeObservableCollection<TRow>();

        internal void SetRows(IEnumerable<TRow> rows)
        {
            Items.Clear();
            foreach (var row in rows)
                Items.Add(row);
        }

        public override string ToString() => string.Join(Environment.NewLine, new[] { header() }.Concat(Items.Select(format)));
    }

    /// <summary>
    /// One property of the solution: its name, symbol, value and unit.
    /// </summary>
    public class IonTrioPropertyRow
    {
        internal IonTrioPropertyRow(PropertyId propertyId, string name, string symbol, double value, string unit)
        {
            PropertyId = propertyId;
            Name = name;
            Symbol = symbol;
            Value = value;
            Unit = unit;
        }

        /// <summary>The property.</summary>
        public PropertyId PropertyId { get; }

        /// <summary>Its name with the ion or electrolyte, e.g. "Molality of Na+1".</summary>
        public string Name { get; }

        /// <summary>Its symbol, e.g. "m(Na+1)".</summary>
        public string Symbol { get; }

        /// <summary>Its value, in Unit.</summary>
        public double Value { get; }

        /// <summary>The unit's symbol, empty for a pure number.</summary>
        public string Unit { get; }
    }

    /// <summary>
    /// One point of an ion trio curve: every property, NaN where the ions have none (the third
    /// ion and the second electrolyte of a binary solution).
    /// </summary>
    public class IonTrioCurveData
    {
        internal IonTrioCurveData(double[] values)
        {
            Values = values;
        }

        /// <summary>The values in PropertyId order.</summary>
        internal double[] Values { get; }

        // Ionic strength and molalities in mol/kg water, excess Gibbs energy in J/kg water.

        public double IonicStrength => Values[(int)PropertyId.IonicStrength];
        public double Molality1 => Values[(int)PropertyId.Ion1Molality];
        public double Molality2 => Values[(int)PropertyId.Ion2Molality];
        public double Molality3 => Values[(int)PropertyId.Ion3Molality];
        public double Siac1 => Values[(int)PropertyId.Ion1ActivityCoefficient];
        public double Siac2 => Values[(int)PropertyId.Ion2ActivityCoefficient];
        public double Siac3 => Values[(int)PropertyId.Ion3ActivityCoefficient];
        public double Gamma1 => Values[(int)PropertyId.Electrolyte1MeanActivity];
        public double Gamma2 => Values[(int)PropertyId.Electrolyte2MeanActivity];
        public double OsmoticCoefficient => Values[(int)PropertyId.OsmoticCoefficient];
        public double WaterActivity => Values[(int)PropertyId.WaterActivity];
        public double ExcessGibbsEnergy => Values[(int)PropertyId.ExcessGibbsEnergy];
    }
}
