/*
 * The phase properties along the solid calculator's p–T path: at each point a solid–fluid flash of
 * the user mixture, in which the components that can freeze may form their pure solids, and the
 * density, enthalpy, entropy and internal energy of every phase present. The tables show the
 * selected property, in the user's units, with one column per phase met along the path (a solid
 * is named by its component); a phase absent at a point has no value (NaN) there. Choosing another
 * property fills the tables again from the same run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.Dll;
using ThermoFAST.Physical;
using ThermoFAST.Solid;

namespace ThermoFAST.PhaseProperties
{
    /// <summary>
    /// Calculates the properties of each phase along the solid calculator's path.
    /// </summary>
    public class Calculator : PathCalculator<List<(string Phase, double MolarMass, double[] Values)>>
    {
        private const int DensityId = 5, CompositionId = 1, SolidFlag = 3;
        private readonly Flash.OutputTable<DataRow> table =
            new Flash.OutputTable<DataRow>(row => Validation.FormatDouble(row.Temperature), row => new[] { row.Pressure }.Concat(row.Values));
        private PhaseProperty selectedProperty;

        /// <summary>Makes the calculator of a controller, whose mixture, units, messages and path it uses.</summary>
        public Calculator(TFCalculator controller) : base(controller, 2, false)
        {
        }

        /// <summary>The properties that may be shown.</summary>
        public IList<PhaseProperty> Properties { get; } = new[]
        {
            new PhaseProperty("Density", DensityId, units => units.DensityUnit, Unit.MolesPerLitre, Unit.KilogramsPerCubicMetre, true),
            new PhaseProperty("Enthalpy", 10, units => units.EnthalpyUnit, Unit.JoulesPerMole, Unit.KilojoulesPerKilogram, false),
            new PhaseProperty("Entropy", 9, units => units.HeatCapacityUnit, Unit.JoulesPerMolePerKelvin, Unit.KilojoulesPerKilogramPerKelvin, false),
            new PhaseProperty("Internal Energy", 11, units => units.EnthalpyUnit, Unit.JoulesPerMole, Unit.KilojoulesPerKilogram, false)
        };

        /// <summary>The property the tables show; choosing another fills them again.</summary>
        public PhaseProperty SelectedProperty
        {
            get => selectedProperty;
            set
            {
                selectedProperty = value;
                UpdateUnits(controller.UserUnits);
                OnPropertyChanged(nameof(SelectedProperty));
            }
        }

        /// <summary>The selected property with its unit, as an axis title.</summary>
        public string PropertyLabel => SelectedProperty == null ? "" : SelectedProperty.Name + " / " + SelectedProperty.Unit(controller.UserUnits).ShortName;

        /// <summary>One row per point of the path: temperature, pressure and the value in each phase.</summary>
        public IList<DataRow> Items => table.Items;

        /// <summary>The column headers: temperature, pressure, then the phases.</summary>
        public string[] ColumnNames => table.ColumnNames;

        /// <summary>The phases met along the path, in the order of the value columns.</summary>
        public string[] PhaseNames { get; private set; } = new string[0];

        /// <summary>Makes sure a property is selected, the first by default.</summary>
        public void RefreshProperties()
        {
            if (!Properties.Contains(SelectedProperty)) SelectedProperty = Properties[0];
        }

        /// <summary>Each phase present, with its molar mass (g/mol) and its properties per mole, in SI.</summary>
        protected override List<(string Phase, double MolarMass, double[] Values)> Calculate(double p, double t)
        {
            var mixture = controller.UserMixture;
            int n = mixture.DllComponentCount;
            if (!Wrapper.SolidFluidFlash(p, t, Enumerable.Repeat(1, n).ToArray(), out int count, controller.Messages)) return null;
            return Enumerable.Range(1, count).Select(k =>
            {
                string name = Wrapper.GetPhaseString(1, k);
                if (Wrapper.GetPhaseFlag(SolidFlag, k))
                {
                    var x = Wrapper.GetPhasePropertyVector(CompositionId, n, k, 1);
                    name += " " + mixture.Items.First(c => c.DllIndex == Array.IndexOf(x, x.Max()) + 1).Alias;
                }
                return (name, Wrapper.GetPhaseProperty(DensityId, k, 2) / Wrapper.GetPhaseProperty(DensityId, k, 1),
                    Properties.Select(property => Wrapper.GetPhaseProperty(property.Attribute, k, 1)).ToArray());
            }).ToList();
        }

        protected override void Fill(IList<(double Pressure, double Temperature, List<(string Phase, double MolarMass, double[] Values)> Result)> results, UnitSet units)
        {
            int property = Properties.IndexOf(SelectedProperty ?? Properties[0]);
            PhaseNames = results.SelectMany(r => r.Result.Select(phase => phase.Phase)).Distinct().ToArray();
            table.Fill(new[] { units.TemperatureHeader, units.PressureHeader }.Concat(PhaseNames).ToArray(), results.Select(r =>
                new DataRow(UserTemperature(r.Temperature, units), UserPressure(r.Pressure, units), PhaseNames.Select(name =>
                    r.Result.Where(phase => phase.Phase == name).Select(phase =>
                        Properties[property].ToUser(phase.Values[property], phase.MolarMass, units)).DefaultIfEmpty(double.NaN).First()).ToArray())));
        }

        protected override void Clear()
        {
            table.Clear();
            PhaseNames = new string[0];
        }

        /// <summary>The table as tab-separated text, headers first.</summary>
        public override string ToString() => table.ToString();
    }

    /// <summary>
    /// A property of a phase, as the DLL gives it per mole, and the user unit it is shown in.
    /// </summary>
    public class PhaseProperty
    {
        private readonly Unit molar, mass;
        private readonly bool perVolume;

        internal PhaseProperty(string name, int attribute, Func<UnitSet, Unit> unit, Unit molar, Unit mass, bool perVolume)
        {
            Name = name;
            Attribute = attribute;
            Unit = unit;
            this.molar = molar;
            this.mass = mass;
            this.perVolume = perVolume;
        }

        /// <summary>The name shown in the property choosers.</summary>
        public string Name { get; }

        /// <summary>The DLL's phase property attribute.</summary>
        internal int Attribute { get; }

        /// <summary>The user's unit of the property.</summary>
        internal Func<UnitSet, Unit> Unit { get; }

        /// <summary>A value per mole (in the molar unit) in the user's unit, per mass through the molar mass (g/mol).</summary>
        internal double ToUser(double value, double molarMass, UnitSet units)
        {
            var unit = Unit(units);
            return unit.Type == molar.Type ? Physical.Unit.Convert(value, molar, unit)
                : Physical.Unit.Convert(perVolume ? value * molarMass : value / molarMass, mass, unit);
        }

        public override string ToString() => Name;
    }

    /// <summary>
    /// One point of the path, in the user's units, with the selected property in each phase.
    /// </summary>
    public class DataRow
    {
        public double Temperature { get; }

        public double Pressure { get; }

        public double[] Values { get; }

        public DataRow(double temperature, double pressure, double[] values)
        {
            Temperature = temperature;
            Pressure = pressure;
            Values = values;
        }
    }
}
