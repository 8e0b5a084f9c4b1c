/*
 * Holds weighted measurement rows used to tune a BIP, with a base class that keeps every row in
 * the user's pressure, temperature and composition units and rewrites stored values when a unit
 * changes. The solid-fluid and vapour-liquid tables each parse tab-separated text, and save or
 * load tab-separated files that start with a header line. The solid-fluid table also fills in a
 * calculated temperature or solubility for each row from the tuning calculator. Rows live in the
 * observable Items collection: RefreshItemsAsync copies them into the plain ItemsAsync list before
 * background work, and RefreshItems copies that list back afterwards. BipErrorTable holds sampled
 * BIP and error pairs under the same two-list scheme.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections.ObjectModel;
using System.IO;

namespace ThermoFAST.Tuning
{
    /// <summary>
    /// A Base class for a table of data that may be used for tuning. Inherited classes have additional helper methods and fields, 
    /// but all have <code>Items</code>, representing the data that will be used for tuning. <code>ItemsAsync</code> contains its
    /// respective copy to be used by a background worker.
    /// </summary>
    public abstract class TuningDataTable
    {
        /// <summary>
        /// Used by the derived tables for unit headers, the current BIP and the calculation calls,
        /// and by CompositionUnit for the molar masses.
        /// </summary>
        protected readonly TFCalculator calculator;

        /// <summary>
        /// These are the units the stored values are currently expressed in. Each starts null, so
        /// the first assignment, made in the constructor, only records the unit.
        /// </summary>
        private Physical.Unit _pressureUnit, _temperatureUnit, _compositionUnit;

        /// <summary>
        /// Returns if all data in the data table is NaN
        /// </summary>
        public bool IsEmpty
        {
            // A table with no rows also counts as empty, because the loop finds no row with data
            // and falls through to true.
            get
            {
                foreach (TuningData td in Items)
                    if (!td.IsEmpty)
                        return false;
                return true;
            }
        }
        /// <summary>
        /// Derived tables parse into this collection, and the unit setters rewrite its rows in
        /// place.
        /// </summary>
        public ObservableCollection<TuningData> Items { get; } = new ObservableCollection<TuningData>();
        /// <summary>
        /// This list holds the same TuningData objects as Items, not copies. TuningData must be a
        /// reference type, since the unit setters assign through foreach variables, so results a
        /// worker writes through this list also show up in the rows of Items.
        /// </summary>
        public System.Collections.Generic.List<TuningData> ItemsAsync { get; } = new System.Collections.Generic.List<TuningData>();
        public TuningDataTable(TFCalculator calculator)
        {
            this.calculator = calculator;

            // Items is still empty at this point, so these setters convert nothing and only store
            // the user's current units.
            TemperatureUnit = calculator.UserUnits.TemperatureUnit;
            PressureUnit = calculator.UserUnits.PressureUnit;
            CompositionUnit = calculator.UserUnits.CompositionUnit;
        }

        /// <summary>
        /// Replaces the table's rows with rows parsed from newline-separated lines of tab-separated
        /// columns. Each derived table sets its own column layout.
        /// </summary>
        public abstract void PopulateFromString(string data);

        // UNITS
        public Physical.Unit PressureUnit
        {
            get => _pressureUnit;
            set
            {
                // Assigning the unit the table already uses skips the conversion pass.
                if (value != _pressureUnit)
                {
                    // TuningData.UnitsUpdating is a static flag shared by every row. Here it is
                    // raised once around the whole pass and lowered before the new unit is
                    // recorded.
                    TuningData.UnitsUpdating = true;
                    // NaN cells stay NaN. Every other pressure is converted from the stored unit
                    // to the incoming one.
                    foreach (TuningData td in Items)
                        if (!double.IsNaN(td.Pressure))
                            td.Pressure = Physical.Unit.Convert(td.Pressure, _pressureUnit, value);
                    TuningData.UnitsUpdating = false;
                    // This is assigned only after the loop, because Convert reads the old unit as
                    // its source. Storing it first would convert each value from the new unit to
                    // itself and leave the numbers unchanged.
                    _pressureUnit = value;
                }
            }
        }
        public Physical.Unit TemperatureUnit
        {
            get => _temperatureUnit;
            set
            {
                if (value != _temperatureUnit)
                {
                    // Unlike in the pressure setter, the static flag is raised and lowered per
                    // row. Both the measured and the calculated temperature are converted, so the
                    // two stay comparable in the same unit.
                    foreach (TuningData td in Items)
                    {
                        TuningData.UnitsUpdating = true;
                        if (!double.IsNaN(td.Temperature))
                            td.Temperature = Physical.Unit.Convert(td.Temperature, _temperatureUnit, value);
                        if (!double.IsNaN(td.CalculatedTemperature))
                            td.CalculatedTemperature = Physical.Unit.Convert(td.CalculatedTemperature, _temperatureUnit, value);
                        TuningData.UnitsUpdating = false;
                    }
                    // Recorded after the loop, so each conversion above used the old unit as its
                    // source.
                    _temperatureUnit = value;
                }
            }
        }
        public Physical.Unit CompositionUnit
        {
            get => _compositionUnit;
            set
            {
                // Conversion runs only when the unit type changes. While _compositionUnit is null,
                // as during the constructor's call, or when only the unit changes within the same
                // type, the new unit is stored and the values are left as they are.
                if (_compositionUnit != null && value.Type != _compositionUnit.Type)
                {
                    // The molar masses of the two tuning components are read once and passed to
                    // every pair conversion below.
                    double[] MW = new double[2] { this.calculator.TuningCalculator.Component1.MolarMass, this.calculator.TuningCalculator.Component2.MolarMass };

                    foreach (TuningData td in Items)
                    {
                        TuningData.UnitsUpdating = true;
                        // A phase's pair is converted only when both of its fractions are present.
                        // If either one is NaN, the pair keeps its old numbers.
                        if (!double.IsNaN(td.LiquidComposition1) && !double.IsNaN(td.LiquidComposition2))
                        {
                            // Both components are converted in one call, because
                            // ConvertComposition takes the whole pair together with the molar
                            // masses and returns the pair in the new type.
                            double[] convertedValues = Physical.Unit.ConvertComposition(new double[2] { td.LiquidComposition1, td.LiquidComposition2 }, MW, _compositionUnit.Type, value.Type);
                            td.LiquidComposition1 = convertedValues[0];
                            td.LiquidComposition2 = convertedValues[1];
                        }
                        if (!double.IsNaN(td.VapourComposition1) && !double.IsNaN(td.VapourComposition2))
                        {
                            double[] convertedValues = Physical.Unit.ConvertComposition(new double[2] { td.VapourComposition1, td.VapourComposition2 }, MW, _compositionUnit.Type, value.Type);
                            td.VapourComposition1 = convertedValues[0];
                            td.VapourComposition2 = convertedValues[1];
                        }
                        if (!double.IsNaN(td.OverallComposition1) && !double.IsNaN(td.OverallComposition2))
                        {
                            double[] convertedValues = Physical.Unit.ConvertComposition(new double[2] { td.OverallComposition1, td.OverallComposition2 }, MW, _compositionUnit.Type, value.Type);
                            td.OverallComposition1 = convertedValues[0];
                            td.OverallComposition2 = convertedValues[1];
                        }
                        TuningData.UnitsUpdating = false;
                    }
                }
                // Assigned after the loop, so the conversions above read the old type as their
                // source.
                _compositionUnit = value;
            }
        }
        /// <summary>
        /// Applies the three units in the same order as the constructor. Each setter leaves the
        /// rows untouched if its unit is unchanged.
        /// </summary>
        public void UpdateUnits(Physical.UnitSet unitSet)
        {
            TemperatureUnit = unitSet.TemperatureUnit;
            PressureUnit = unitSet.PressureUnit;
            CompositionUnit = unitSet.CompositionUnit;
        }

        /// <summary>
        /// Adds empty <code>TuningData</code> items to the table
        /// </summary>
        /// <param name="count">Number of items to add</param>
        public void Add(int count = 1)
        {
            // A count of zero or less adds nothing.
            for (int i = 0; i < count; i++)
                Items.Add(new TuningData());
        }
        public void Add(TuningData row) => Items.Add(row);
        public void Clear() => Items.Clear();
        public void ClearEmpty()
        {
            // The loop walks backwards, so RemoveAt only shifts rows that have already been
            // checked.
            for (int i = Items.Count - 1; i >= 0; i--)
                if (Items[i].IsEmpty) Items.RemoveAt(i);
        }
        /// <summary>
        /// Replaces ItemsAsync with the current rows, so a background worker iterates a plain list
        /// instead of the observable collection.
        /// </summary>
        public void RefreshItemsAsync()
        {
            ItemsAsync.Clear();
            foreach (TuningData entry in Items)
                ItemsAsync.Add(entry);
        }
        /// <summary>
        /// Copies worker results back. Clearing and re-adding the rows raises change notifications
        /// on Items.
        /// </summary>
        public void RefreshItems()
        {
            Items.Clear();
            foreach (TuningData entry in ItemsAsync)
                Items.Add(entry);
        }
    }

    public class SfeDataTable : TuningDataTable
    {
        public SfeDataTable(TFCalculator calculator) : base(calculator) { }

        public override void PopulateFromString(string data)
        {
            Clear();

            // Rows are split on '\n' and columns on '\t'. The first five columns must parse as
            // weight, temperature, pressure and the two compositions, or the row is skipped.
            string[] arrayRows = data.Split('\n');
            foreach (string arrayRow in arrayRows)
            {
                string[] arrayColumns = arrayRow.Split('\t');
                if (arrayColumns.Length < 5) return;
                if (double.TryParse(arrayColumns[0], out double Weight) && double.TryParse(arrayColumns[1], out double T) &&
                    double.TryParse(arrayColumns[2], out double P) && double.TryParse(arrayColumns[3], out double Comp1) &&
                    double.TryParse(arrayColumns[4], out double Comp2))
                {
                    double Comp1Calc = double.NaN, Comp2Calc = double.NaN;
                    // With fewer than seven columns, both calculated compositions stay NaN. With
                    // seven or more, both must parse or the whole row is dropped. For example,
                    // "1\t250\t10\t0.9\t0.1" gives a row with NaN calculated compositions.
                    if (arrayColumns.Length < 7 || (double.TryParse(arrayColumns[5], out Comp1Calc) && double.TryParse(arrayColumns[6], out Comp2Calc)))
                        Items.Add(new TuningData(Weight, T, P, Comp1, Comp2, Comp1Calc, Comp2Calc));
                }
            }
        }

        public override string ToString()
        {
            // The header comes from the user's unit headers. Only the liquid composition pair is
            // written, which gives the five columns that Load requires.
            string tilesList = "Weight" + '\t' + this.calculator.UserUnits.TemperatureHeader + '\t' + this.calculator.UserUnits.PressureHeader + '\t' + this.calculator.UserUnits.Composition1Header + '\t' + this.calculator.UserUnits.Composition2Header;
            // Rows with no data are left out of the text.
            foreach (TuningData td in Items)
                if (!td.IsEmpty)
                    tilesList += '\n' + Validation.FormatDouble(td.Weight) + '\t' + Validation.FormatDouble(td.Temperature) + '\t' + Validation.FormatDouble(td.Pressure) + '\t' + Validation.FormatDouble(td.LiquidComposition1) + '\t' + Validation.FormatDouble(td.LiquidComposition2);
            return tilesList;
        }

        public void CalculateTemperature(object sender = null, DoWorkEventArgs e = null)
        {
            // A non-null sender, as when this runs as a BackgroundWorker's DoWork handler, selects
            // ItemsAsync. A direct call with no arguments works on Items.
            bool async = sender != null;
            System.Collections.Generic.IList<TuningData> rowList;
            if (async)
                rowList = ItemsAsync;
            else
                rowList = Items;

            // The BIP is read once, so every row in this pass uses the same value.
            double bip = this.calculator.TuningCalculator.CurrentSfeBip;
            // If sender is not a BackgroundWorker, worker is null. ItemsAsync is still used, but
            // there is no progress reporting and no cancellation check.
            BackgroundWorker worker = sender as BackgroundWorker;
            for (int i = 0; i < rowList.Count; i++)
            {
                // Cancel the cycle early, if needed
                if (async && worker != null && worker.CancellationPending)
                {
                    // Returning here leaves rows before index i with new results and the later
                    // rows with their previous ones.
                    if (e != null) e.Cancel = true;
                    return;
                }

                // Otherwise, proceed
                if (worker != null) worker.ReportProgress(i * 100 / rowList.Count);
                TuningData row = rowList[i];
                // The result is written into the row object itself, so it is visible through both
                // lists.
                row.CalculatedTemperature = this.calculator.TuningCalculator.SfeCalculatedTemperature(bip, row.Pressure, row.LiquidComposition1,
                                                                                             row.LiquidComposition2, row.Temperature);
            }
        }

        public void CalculateSolubility(object sender = null, DoWorkEventArgs e = null)
        {
            // Uses the same list choice, progress reporting and cancellation rules as
            // CalculateTemperature, but fills CalculatedSolubility.
            bool async = sender != null;
            System.Collections.Generic.IList<TuningData> rowList;
            if (async)
                rowList = ItemsAsync;
            else
                rowList = Items;

            double bip = this.calculator.TuningCalculator.CurrentSfeBip;
            BackgroundWorker worker = sender as BackgroundWorker;
            for (int i = 0; i < rowList.Count; i++)
            {
                // Cancel the cycle early, if needed
                if (async && worker != null && worker.CancellationPending)
                {
                    if (e != null) e.Cancel = true;
                    return;
                }

                // Otherwise, proceed
                if (worker != null) worker.ReportProgress(i * 100 / rowList.Count);
                TuningData row = rowList[i];
                // The argument order differs from the temperature call: temperature comes before
                // the two liquid compositions here.
                row.CalculatedSolubility = this.calculator.TuningCalculator.SfeCalculatedSolubility(bip, row.Pressure, row.Temperature,
                                                                                             row.LiquidComposition1, row.LiquidComposition2);
            }
        }

        public void Save(string fileName)
        {
            // The text always starts with the header row, even when no row has data.
            string tilesList = ToString();

            if (tilesList != "") File.WriteAllText(fileName, tilesList);
        }

        public void Load(string fileName)
        {
            // The table is cleared before the file is checked, so a missing file leaves it empty.
            Clear();

            if (File.Exists(fileName))
            {
                using (StreamReader str = new StreamReader(fileName))
                {
                    if (str.Peek() < 0) return;  // File is empty (no header)
                    // The first line is treated as the header and discarded without being checked.
                    str.ReadLine();
                    while (str.Peek() >= 0) // Read rest of lines
                    {
                        var columnValues = str.ReadLine().Split('\t');
                        // A row needs exactly five columns that all parse, or it is skipped
                        // silently. The values are stored as read, with no unit conversion.
                        if (columnValues.Length == 5 && double.TryParse(columnValues[0], out double weight) && double.TryParse(columnValues[1], out double temperature) && double.TryParse(columnValues[2], out double pressure) && double.TryParse(columnValues[3], out double comp1) && double.TryParse(columnValues[4], out double comp2))
                            Items.Add(new TuningData(weight, temperature, pressure, comp1, comp2));
                    }
                }
            }
        }
    }

    public class VleDataTable : TuningDataTable
    {
        public VleDataTable(TFCalculator calculator) : base(calculator) { }

        public override void PopulateFromString(string data)
        {
            Clear();

            string[] arrayRows = data.Split('\n');
            foreach (string arrayRow in arrayRows)
            {
                string[] arrayColumns = arrayRow.Split('\t');
                // A six-column row holds one component's liquid, vapour and overall fractions, and
                // the other component's fractions are derived below.
                if (arrayColumns.Length == 6)
                {
                    // The calculator's VLE tuning variable decides which component the three
                    // columns belong to. For the two combined liquid-and-vapour variables neither
                    // branch matches, so six-column rows are dropped.
                    if (this.calculator.TuningCalculator.VleTuningVariable == TuningVariable.LiquidFractionComponent1 ||
                        this.calculator.TuningCalculator.VleTuningVariable == TuningVariable.VapourFractionComponent1)
                    {
                        if (double.TryParse(arrayColumns[0], out double Weight) && double.TryParse(arrayColumns[1], out double T) &&
                            double.TryParse(arrayColumns[2], out double P) && double.TryParse(arrayColumns[3], out double Liq1) &&
                            double.TryParse(arrayColumns[4], out double Vap1) && double.TryParse(arrayColumns[5], out double Overall1))
                        {
                            // Each pair is made to sum to 1. For example, a Liq1 of 0.3 gives a
                            // Liq2 of 0.7.
                            double Liq2 = 1 - Liq1, Vap2 = 1 - Vap1, Overall2 = 1 - Overall1;
                            Items.Add(new TuningData(Weight, T, P, Liq1, Liq2, Vap1, Vap2, Overall1, Overall2));
                        }
                    }
                    else if (this.calculator.TuningCalculator.VleTuningVariable == TuningVariable.LiquidFractionComponent2 ||
                             this.calculator.TuningCalculator.VleTuningVariable == TuningVariable.VapourFractionComponent2)
                    {
                        if (double.TryParse(arrayColumns[0], out double Weight) && double.TryParse(arrayColumns[1], out double T) &&
                            double.TryParse(arrayColumns[2], out double P) && double.TryParse(arrayColumns[3], out double Liq2) &&
                            double.TryParse(arrayColumns[4], out double Vap2) && double.TryParse(arrayColumns[5], out double Overall2))
                        {
                            // This is the mirror case: the columns give component 2, and component
                            // 1 is 1 minus each value.
                            double Liq1 = 1 - Liq2, Vap1 = 1 - Vap2, Overall1 = 1 - Overall2;
                            Items.Add(new TuningData(Weight, T, P, Liq1, Liq2, Vap1, Vap2, Overall1, Overall2));
                        }
                    }
                }
                else if (arrayColumns.Length == 9)
                {
                    if (double.TryParse(arrayColumns[0], out double Weight) && double.TryParse(arrayColumns[1], out double T) &&
                        double.TryParse(arrayColumns[2], out double P) && double.TryParse(arrayColumns[3], out double Liq1) &&
                        double.TryParse(arrayColumns[4], out double Liq2) && double.TryParse(arrayColumns[5], out double Vap1) &&
                        double.TryParse(arrayColumns[6], out double Vap2) && double.TryParse(arrayColumns[7], out double Overall1) &&
                        double.TryParse(arrayColumns[8], out double Overall2))
                        Items.Add(new TuningData(Weight, T, P, Liq1, Liq2, Vap1, Vap2, Overall1, Overall2));
                }
            }
        }

        public override string ToString()
        {
            // All nine columns are always written, so text parsed from six columns is saved as
            // nine, the only width Load accepts.
            string tilesList = "Weight" + '\t' + this.calculator.UserUnits.TemperatureHeader + '\t' + this.calculator.UserUnits.PressureHeader + '\t' + this.calculator.UserUnits.LiquidComposition1Header + '\t' + this.calculator.UserUnits.LiquidComposition2Header + '\t' + this.calculator.UserUnits.VapourComposition1Header + '\t' + this.calculator.UserUnits.VapourComposition2Header + '\t' + this.calculator.UserUnits.OverallComposition1Header + '\t' + this.calculator.UserUnits.OverallComposition2Header;
            foreach (TuningData td in Items)
                if (!td.IsEmpty)
                    tilesList += '\n' + Validation.FormatDouble(td.Weight) + '\t' + Validation.FormatDouble(td.Temperature) + '\t' + Validation.FormatDouble(td.Pressure) + '\t' + Validation.FormatDouble(td.LiquidComposition1) + '\t' + Validation.FormatDouble(td.LiquidComposition2) + '\t' + Validation.FormatDouble(td.VapourComposition1) + '\t' + Validation.FormatDouble(td.VapourComposition2) + '\t' + Validation.FormatDouble(td.OverallComposition1) + '\t' + Validation.FormatDouble(td.OverallComposition2);
            return tilesList;
        }

        public void Save(string fileName)
        {
            string tilesList = ToString();

            if (tilesList != "") File.WriteAllText(fileName, tilesList);
        }

        public void Load(string fileName)
        {
            // The table is cleared first, so a missing or header-only file leaves it empty.
            Clear();

            if (File.Exists(fileName))
            {
                using (StreamReader str = new StreamReader(fileName))
                {

                    if (str.Peek() < 0) return;  // File is empty (no header)
                    str.ReadLine();
                    while (str.Peek() >= 0) // Read rest of lines
                    {
                        var columnValues = str.ReadLine().Split('\t');
                        // Load accepts only nine-column rows, unlike PopulateFromString, which
                        // also accepts six.
                        if (columnValues.Length == 9 && double.TryParse(columnValues[0], out double weight) &&
                                                         double.TryParse(columnValues[1], out double temperature) &&
                                                         double.TryParse(columnValues[2], out double pressure) &&
                                                         double.TryParse(columnValues[3], out double liq1) &&
                                                         double.TryParse(columnValues[4], out double liq2) &&
                                                         double.TryParse(columnValues[5], out double vapour1) &&
                                                         double.TryParse(columnValues[6], out double vapour2) &&
                                                         double.TryParse(columnValues[7], out double fractionComponent1) &&
                                                         double.TryParse(columnValues[8], out double fractionComponent2))
                            Items.Add(new TuningData(weight, temperature, pressure, liq1, liq2, vapour1, vapour2, fractionComponent1, fractionComponent2));
                    }
                }
            }
        }
    }

    /// <summary>
    /// Table for storing sampled BIP and Error values
    /// </summary>
    public class BipErrorTable
    {
        /// <summary>Number of BIPs in the table</summary>
        public int Count => Items.Count;

        /// <summary>Collection of Bip and Error pairs</summary>
        public ObservableCollection<BipError> Items { get; } = new ObservableCollection<BipError>();

        /// <summary>Collection of copies of Bip and Error pairs, used for async operations</summary>
        public System.Collections.Generic.List<BipError> ItemsAsync { get; } = new System.Collections.Generic.List<BipError>();


        public BipErrorTable() { }

        public void Clear() => Items.Clear();
        /// <summary>
        /// ClearAsync and AddAsync touch only ItemsAsync, so a worker can collect samples without
        /// touching Items until RefreshItems runs.
        /// </summary>
        public void ClearAsync() => ItemsAsync.Clear();
        public void Add(double bip, double error) => Items.Add(new BipError(bip, error));
        public void AddAsync(double bip, double error) => ItemsAsync.Add(new BipError(bip, error));
        /// <summary>
        /// Copies the entries in Items into ItemsAsync.
        /// </summary>
        public void RefreshItemsAsync()
        {
            ItemsAsync.Clear();
            foreach (BipError entry in Items)
                ItemsAsync.Add(entry);
        }
        /// <summary>
        /// Replaces Items with the samples gathered in ItemsAsync, raising change notifications as
        /// the entries are re-added.
        /// </summary>
        public void RefreshItems()
        {
            Items.Clear();
            foreach (BipError entry in ItemsAsync)
                Items.Add(entry);
        }
    }
}
