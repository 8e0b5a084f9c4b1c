/*
 * Keeps one editable table of tuning measurement rows, together with its units, and is shared by
 * the VLE and SFE tables. Items is the collection the interface edits. RefreshItemsAsync fills
 * ItemsAsync from it for background calculations, and RefreshItems moves those rows back. Changing
 * a unit property converts every stored row in place, so the stored numbers follow the current
 * units. Text goes out through FormatDataset and comes in through ReadDataset, which checks the
 * whole table before it replaces any rows and, for imports, adopts the file's units.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using ThermoFAST.Message;
using ThermoFAST.Physical;

namespace ThermoFAST.Tuning
{
    /// <summary>
    /// Provides a base for a table of tuning data that is shared between VLE and SFE
    /// tuning, containing elements common to both.
    /// </summary>
    public abstract class TuningDataTable
    {
        /// <summary>
        /// The observable collection of <see cref="TuningData"/> for use with the frontend.
        /// </summary>
        public ObservableCollection<TuningData> Items { get; } = new NativeObservableCollection<TuningData>();

        /// <summary>
        /// The list of <see cref="TuningData"/> supplied to the main thread for use when the
        /// frontend isn't expecting it (e.g. generating the tuning objective).
        /// </summary>
        public List<TuningData> ItemsAsync { get; } = new List<TuningData>();

        /// <summary>
        /// The calculator that owns this data set.
        /// </summary>
        protected readonly TFCalculator calculator;

        /// <summary>
        /// Populates the data set from a tab-separated string, one row per line.
        /// </summary>
        /// <param name="data">The data to populate the internal dataset from</param>
        public abstract void PopulateFromString(string data);

        /// <summary>
        /// Backing field; null until the constructor's first assignment.
        /// </summary>
        private Unit _pressureUnit;
        public Unit PressureUnit
        {
            get
            {
                return _pressureUnit;
            }
            set
            {
                // Assigning the same unit does nothing. Otherwise each row's pressure is converted
                // from the old unit to the new one, and NaN marks a missing value that is left
                // alone. The field is updated only after the loop, so the conversion still uses
                // the old unit as its source.
                if (value != _pressureUnit)
                {
                    // TuningData.UnitsUpdating is static, so it is raised for every row while
                    // converted values are written and lowered when the loop ends.
                    TuningData.UnitsUpdating = true;
                    foreach (TuningData tuningData in Items)
                        if (!double.IsNaN(tuningData.Pressure))
                            tuningData.Pressure = Unit.Convert(tuningData.Pressure, _pressureUnit, value);
                    TuningData.UnitsUpdating = false;

                    _pressureUnit = value;
                }
            }
        }

        private Unit _temperatureUnit;
        public Unit TemperatureUnit
        {
            get
            {
                return _temperatureUnit;
            }
            set
            {
                // Converts both the measured and the calculated temperature of each row, raising
                // and lowering the flag around each row; NaN values stay NaN.
                if (value != _temperatureUnit)
                {
                    foreach (TuningData tuningData in Items)
                    {
                        TuningData.UnitsUpdating = true;
                        if (!double.IsNaN(tuningData.Temperature))
                            tuningData.Temperature = Unit.Convert(tuningData.Temperature, _temperatureUnit, value);
                        if (!double.IsNaN(tuningData.CalculatedTemperature))
                            tuningData.CalculatedTemperature = Unit.Convert(tuningData.CalculatedTemperature, _temperatureUnit, value);
                        TuningData.UnitsUpdating = false;
                    }
                    _temperatureUnit = value;
                }
            }
        }

        private Unit _compositionUnit;
        public Unit CompositionUnit
        {
            get
            {
                return _compositionUnit;
            }
            set
            {
                // Conversion runs only when the basis type changes, because a new unit of the same
                // type leaves the numbers as they are. The first assignment, from the constructor,
                // finds the field null and skips conversion.
                if (_compositionUnit != null && value.Type != _compositionUnit.Type)
                {
                    // The molar masses of the two selected tuning components are fetched once for
                    // all rows, since ConvertComposition needs them to change basis.
                    double[] molarMasses = calculator.TuningCalculator.GetSelectedMolarMasses();

                    foreach (TuningData tuningData in Items)
                    {
                        TuningData.UnitsUpdating = true;
                        // Each phase's pair is converted together and only when both fractions are
                        // present, because ConvertComposition takes the whole pair.
                        if (!double.IsNaN(tuningData.LiquidComposition1) && !double.IsNaN(tuningData.LiquidComposition2))
                        {
                            double[] converted = Unit.ConvertComposition(new double[] { tuningData.LiquidComposition1, tuningData.LiquidComposition2 }, molarMasses, _compositionUnit.Type, value.Type);
                            tuningData.LiquidComposition1 = converted[0];
                            tuningData.LiquidComposition2 = converted[1];
                        }
                        if (!double.IsNaN(tuningData.VapourComposition1) && !double.IsNaN(tuningData.VapourComposition2))
                        {
                            double[] converted = Unit.ConvertComposition(new double[] { tuningData.VapourComposition1, tuningData.VapourComposition2 }, molarMasses, _compositionUnit.Type, value.Type);
                            tuningData.VapourComposition1 = converted[0];
                            tuningData.VapourComposition2 = converted[1];
                        }
                        if (!double.IsNaN(tuningData.OverallComposition1) && !double.IsNaN(tuningData.OverallComposition2))
                        {
                            double[] converted = Unit.ConvertComposition(new double[] { tuningData.OverallComposition1, tuningData.OverallComposition2 }, molarMasses, _compositionUnit.Type, value.Type);
                            tuningData.OverallComposition1 = converted[0];
                            tuningData.OverallComposition2 = converted[1];
                        }
                        TuningData.UnitsUpdating = false;
                    }
                }
                _compositionUnit = value;
            }
        }

        /// <summary>
        /// True when no row holds data, including when the table has no rows at all.
        /// </summary>
        public bool IsEmpty
        {
            get
            {
                foreach (TuningData tuningData in Items)
                    if (!tuningData.IsEmpty)
                        return false;
                return true;
            }
        }

        /// <summary>
        /// Adopts the calculator's user units; Items is still empty here, so the setters only store
        /// the units.
        /// </summary>
        public TuningDataTable(TFCalculator calculator)
        {
            this.calculator = calculator;

            TemperatureUnit = calculator.UserUnits.TemperatureUnit;
            PressureUnit = calculator.UserUnits.PressureUnit;
            CompositionUnit = calculator.UserUnits.CompositionUnit;
        }

        /// <summary>
        /// Unlike the constructor, this converts every existing row into the new units: temperature
        /// first, then pressure, then composition.
        /// </summary>
        public void UpdateUnits(UnitSet unitSet)
        {
            TemperatureUnit = unitSet.TemperatureUnit;
            PressureUnit = unitSet.PressureUnit;
            CompositionUnit = unitSet.CompositionUnit;
        }

        /// <summary>
        /// Appends count blank rows; a count of zero or less adds none.
        /// </summary>
        public void Add(int count = 1)
        {
            for (int i = 0; i < count; i++)
                Items.Add(new TuningData());
        }

        public void Add(TuningData row)
        {
            Items.Add(row);
        }

        public void Clear()
        {
            Items.Clear();
        }

        /// <summary>
        /// Walks from the end so that RemoveAt doesn't shift rows not yet visited.
        /// </summary>
        public void ClearEmpty()
        {
            for (int i = Items.Count - 1; i >= 0; i--)
            {
                if (Items[i].IsEmpty)
                    Items.RemoveAt(i);
            }
        }

        /// <summary>
        /// Formats the dataset as a tab-delimited table with a header row naming the table's units.
        /// Each non-empty row is written with <paramref name="formatValue"/>.
        /// </summary>
        protected string FormatDataset(bool vle, Func<double, string> formatValue)
        {
            // The header row is built from the table's own units, which the values are in, and is
            // always written, so an empty table still yields one line.
            var units = new UnitSet { TemperatureUnit = TemperatureUnit, PressureUnit = PressureUnit, CompositionUnit = CompositionUnit };
            var sb = new StringBuilder("Weight\t" + units.TemperatureHeader
                + "\t" + units.PressureHeader);

            if (vle)
                sb.Append("\t" + units.LiquidComposition1Header
                    + "\t" + units.LiquidComposition2Header
                    + "\t" + units.VapourComposition1Header
                    + "\t" + units.VapourComposition2Header
                    + "\t" + units.OverallComposition1Header
                    + "\t" + units.OverallComposition2Header);
            else
                sb.Append("\t" + units.Composition1Header + "\t" + units.Composition2Header);

            foreach (TuningData tuningData in Items)
            {
                if (!tuningData.IsEmpty)
                {
                    // Column order matches the header: weight, temperature, pressure, then the
                    // composition pairs, with SFE rows ending after the liquid pair. Rows are
                    // separated by '\n' and empty rows are skipped.
                    double[] data = vle
                        ? new double[] { tuningData.Weight, tuningData.Temperature, tuningData.Pressure,
                            tuningData.LiquidComposition1, tuningData.LiquidComposition2,
                            tuningData.VapourComposition1, tuningData.VapourComposition2,
                            tuningData.OverallComposition1, tuningData.OverallComposition2 }
                        : new double[] { tuningData.Weight, tuningData.Temperature, tuningData.Pressure,
                            tuningData.LiquidComposition1, tuningData.LiquidComposition2 };
                    sb.Append('\n').Append(string.Join("\t", data.Select(formatValue)));
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Exports a neutral tab-delimited snapshot (dot decimal, up to 17 significant digits so double values round-trip exactly).
        /// </summary>
        protected string ExportDataset(bool vle)
        {
            // NaN becomes an empty cell, which ReadDataset reads back as NaN.
            return FormatDataset(vle, value => double.IsNaN(value) ? string.Empty : value.ToString("G17", CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// Saves a neutral tab-delimited snapshot (dot decimal, up to 17 significant digits so double values round-trip exactly).
        /// </summary>
        protected void SaveDataset(string fileName, bool vle)
        {
            // Replaces any existing file with the exported text.
            File.WriteAllText(fileName, ExportDataset(vle));
        }

        /// <summary>
        /// Loads a neutral tab-delimited snapshot into this typed data set.
        /// </summary>
        protected void LoadDataset(string fileName, bool vle)
        {
            // A missing file and a file with no characters both leave the table empty rather than
            // failing.
            if (!File.Exists(fileName))
            {
                Clear();
                return;
            }

            try
            {
                using (var reader = new StreamReader(fileName))
                {
                    if (reader.Peek() < 0)
                        Clear();
                    else
                        ReadDataset(reader, vle, false);
                }
            }
            catch (InvalidDataException ex)
            {
                // Malformed content is reported as a message and the table keeps its previous
                // rows, because ReadDataset replaces rows only after every line has parsed. Other
                // exceptions, such as I/O errors, are not caught here.
                calculator.Messages.Enqueue(new DataFileReadError(fileName, ex.Message));
            }
        }

        /// <summary>
        /// Imports a clipboard or manually written table. Cells are matched by column position and empty
        /// cells mark missing values. Every column header must name its unit; the table adopts those units.
        /// </summary>
        protected void ImportDataset(string tsv, bool vle)
        {
            // Nothing is caught here, so malformed text reaches the caller as InvalidDataException
            // and the current rows stay in place.
            using (var reader = new StringReader(tsv))
                ReadDataset(reader, vle, true);
        }

        /// <summary>
        /// Parses a header line and data lines into rows. With useSavedUnits false (file load),
        /// values are converted into this table's current units. With it true (import), the table
        /// switches to the file's units and keeps the values as read.
        /// </summary>
        private void ReadDataset(TextReader reader, bool vle, bool useSavedUnits)
        {
            string headerLine = reader.ReadLine();
            if (headerLine == null)
                throw new InvalidDataException("The dataset is empty.");

            string[] columns = headerLine.Split('\t');
            string[] labels = vle
                ? new[] { "Component 1 Liquid Fraction", "Component 2 Liquid Fraction", "Component 1 Vapour Fraction", "Component 2 Vapour Fraction", "Component 1 Overall Fraction", "Component 2 Overall Fraction" }
                : new[] { "Component 1 Fraction", "Component 2 Fraction" };
            // The header must have exactly three fixed columns plus one per composition label, 9
            // for VLE and 5 for SFE, and its first cell must be Weight.
            if (columns.Length != 3 + labels.Length || columns[0].Trim() != "Weight")
                throw new InvalidDataException("Expected a " + (vle ? "VLE" : "SFE") + " dataset header with explicit units.");

            // Each header must read label, ' / ', then the short or long name of a supported unit;
            // see ReadSavedUnit.
            Unit temperatureUnit = ReadSavedUnit(columns[1], "Temperature", Unit.TemperatureUnits);
            Unit pressureUnit = ReadSavedUnit(columns[2], "Pressure", Unit.PressureUnits);
            Unit[] compositionUnits = labels.Select((label, i) => ReadSavedUnit(columns[i + 3], label, Unit.CustomCompositionUnits)).ToArray();
            // Every composition column must name the same Unit, so one conversion applies to every
            // pair.
            if (compositionUnits.Any(unit => unit != compositionUnits[0]))
                throw new InvalidDataException("All composition columns must specify the same saved unit and basis.");
            Unit compositionUnit = compositionUnits[0];

            double[] molarMasses = null;
            // Molar masses are needed only when loading into a table whose composition basis type
            // differs. They must all be finite and positive, otherwise reading stops before any
            // row is parsed.
            if (!useSavedUnits && compositionUnit.Type != CompositionUnit.Type)
            {
                molarMasses = calculator.TuningCalculator.GetSelectedMolarMasses();
                if (molarMasses.Any(mass => double.IsNaN(mass) || double.IsInfinity(mass) || mass <= 0))
                    throw new InvalidDataException("Select both tuning components with valid molar masses before converting mass/molar fractions.");
            }

            var importedRows = new List<TuningData>();
            string line;
            int lineNumber = 1;
            while ((line = reader.ReadLine()) != null)
            {
                lineNumber++;
                // Blank lines are skipped but still counted.
                if (string.IsNullOrWhiteSpace(line))
                    continue;

                string[] cells = line.Split('\t');
                if (cells.Length != columns.Length)
                    throw new InvalidDataException($"Line {lineNumber}: expected {columns.Length} tab-separated columns, found {cells.Length}. Keep empty fields for missing values.");

                double[] data = new double[cells.Length];
                for (int i = 0; i < cells.Length; i++)
                {
                    // Whitespace-only cells become NaN. Anything else must parse with the
                    // invariant culture, so a comma decimal or a thousands separator is rejected.
                    if (string.IsNullOrWhiteSpace(cells[i]))
                        data[i] = double.NaN;
                    else if (!double.TryParse(cells[i], NumberStyles.Float, CultureInfo.InvariantCulture, out data[i]))
                        throw new InvalidDataException($"Line {lineNumber}, column {i + 1} ({columns[i]}): expected a number using '.' as the decimal separator (no thousands separators), or an empty field, found '{cells[i]}'.");
                }

                // Historical TFAST files normally provide only component one composition columns.
                for (int i = 3; i < data.Length; i += 2)
                    if (double.IsNaN(data[i + 1]))
                        data[i + 1] = 1d - data[i];

                // By this point each missing second fraction has been filled from the first: 0.3
                // with an empty partner becomes 0.3 and 0.7. A missing first fraction stays NaN,
                // and then so does the filled second fraction.
                TuningData row = vle
                    ? new TuningData(data[0], data[1], data[2], data[3], data[4], data[5], data[6], data[7], data[8])
                    : new TuningData(data[0], data[1], data[2], data[3], data[4]);

                // Preserve which component was specified in the saved bulk composition. This
                // keeps the saved basis authoritative when TFAST recalculates through the other
                // component after a tuning-component change.
                if (data[4] == 1d - data[3])
                    row.LiquidComposition1 = data[3];
                // These checks use exact equality. A pair filled in above always matches, while a
                // typed pair matches only when 1 minus the first value reproduces the second bit
                // for bit.
                if (vle)
                {
                    if (data[6] == 1d - data[5])
                        row.VapourComposition1 = data[5];
                    if (data[8] == 1d - data[7])
                        row.OverallComposition1 = data[7];
                }

                // Temperature and pressure are converted only when the file's unit differs from
                // the table's.
                if (!useSavedUnits)
                {
                    if (temperatureUnit != TemperatureUnit)
                        row.Temperature = Unit.Convert(row.Temperature, temperatureUnit, TemperatureUnit);
                    if (pressureUnit != PressureUnit)
                        row.Pressure = Unit.Convert(row.Pressure, pressureUnit, PressureUnit);

                    // molarMasses is non-null only when the basis type differs. Each pair is
                    // converted, and the converted second fraction is stored.
                    if (molarMasses != null)
                    {
                        row.LiquidComposition2 = ConvertSavedFraction(row.LiquidComposition1, row.LiquidComposition2, molarMasses, compositionUnit, CompositionUnit);
                        if (vle)
                        {
                            row.VapourComposition2 = ConvertSavedFraction(row.VapourComposition1, row.VapourComposition2, molarMasses, compositionUnit, CompositionUnit);
                            row.OverallComposition2 = ConvertSavedFraction(row.OverallComposition1, row.OverallComposition2, molarMasses, compositionUnit, CompositionUnit);
                        }
                    }
                }

                importedRows.Add(row);
            }

            // The table is cleared only after every line has parsed, so a failure leaves the
            // existing rows untouched. Saved units are adopted while Items is empty, so the
            // setters convert nothing and the imported values stay in the file's units.
            Clear();
            if (useSavedUnits)
            {
                TemperatureUnit = temperatureUnit;
                PressureUnit = pressureUnit;
                CompositionUnit = compositionUnit;
            }
            foreach (TuningData row in importedRows)
                Items.Add(row);
        }

        /// <summary>
        /// Accepts a header made of the label, ' / ', then a supported unit's short or long name.
        /// The prefix match is ordinal and case-sensitive, and spaces around the header and the
        /// unit name are trimmed. Anything else throws InvalidDataException.
        /// </summary>
        private static Unit ReadSavedUnit(string header, string label, IEnumerable<Unit> supported)
        {
            string prefix = label + " / ";
            string trimmed = header.Trim();
            if (trimmed.StartsWith(prefix, StringComparison.Ordinal))
            {
                string name = trimmed.Substring(prefix.Length).Trim();
                var unit = supported.FirstOrDefault(candidate => candidate.ShortName == name || candidate.LongName == name);
                if (unit != null)
                    return unit;
            }
            throw new InvalidDataException($"Unsupported or missing saved units for {label}: '{header}'.");
        }

        /// <summary>
        /// Converts the pair between basis types and returns only the converted value of the second
        /// component.
        /// </summary>
        private static double ConvertSavedFraction(double first, double second, double[] molarMasses, Unit source, Unit target)
        {
            return Unit.ConvertComposition(new[] { first, second }, molarMasses, source.Type, target.Type)[1];
        }

        #region Asynchronous versions of ObservableCollections

        /// <summary>
        /// Rebuilds ItemsAsync from Items using each row's Copy, giving a background calculation
        /// its own list to work on.
        /// </summary>
        public void RefreshItemsAsync()
        {
            ItemsAsync.Clear();

            foreach (TuningData item in Items)
                ItemsAsync.Add(item.Copy());
        }

        /// <summary>
        /// Puts the ItemsAsync row objects themselves back into Items, so after a round trip Items
        /// holds the rows the calculation updated.
        /// </summary>
        public void RefreshItems()
        {
            Items.Clear();
            foreach (TuningData item in ItemsAsync)
                Items.Add(item);
        }

        #endregion
    }
}
