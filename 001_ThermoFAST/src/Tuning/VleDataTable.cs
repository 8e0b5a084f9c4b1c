/*
 * Holds vapour-liquid equilibrium (VLE) measurement rows for tuning. Each row has weight,
 * temperature, pressure and liquid, vapour and overall fraction pairs. PopulateFromString reads
 * free-form tab-separated text and, for six-column rows, derives the other component from the
 * tuning variable. ToString, Save, Load and ImportTsv use the base table's nine-column layout.
 * CalculateCompositions fills the liquid and vapour fractions from a flash of each row.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using ThermoFAST.Physical;

namespace ThermoFAST.Tuning
{
    /// <summary>
    /// Manages a VLE experimental dataset used for tuning and provides methods of calculating and
    /// comparing against experimental values.
    /// </summary>
    public class VleDataTable : TuningDataTable
    {
        /// <summary>
        /// A constructor that defines the reference to the underlying calculator to be used.
        /// </summary>
        /// <param name="calculator">The driving calculator</param>
        public VleDataTable(TFCalculator calculator) : base(calculator) { }

        /// <summary>
        /// Populates the data set from a string supplied from either the terminal or the graphical
        /// user interface. Each row is on a new line and holds either 6 or 9 tab-separated values.
        /// With 6 values: weight, temperature, pressure, then the liquid, vapour and overall
        /// composition of the component selected by the tuning variable; the other component is
        /// derived. With 9 values: weight, temperature, pressure, then both components' liquid,
        /// vapour and overall compositions.
        /// </summary>
        /// <param name="data">The data to populate the internal dataset from</param>
        public override void PopulateFromString(string data)
        {
            // Existing rows are removed first. A line that doesn't parse is skipped on its own
            // rather than ending the read.
            Clear();

            string[] lines = data.Split('\n');

            foreach (string line in lines)
            {
                string[] columns = line.Split('\t');

                double weight, temperature, pressure, liquidComposition1, liquidComposition2, vapourComposition1, vapourComposition2, overallComposition1, overallComposition2;
                // For six-cell rows the tuning variable decides which component the fractions
                // belong to, and the other is one minus it: a liquid fraction of 0.25 gives 0.75
                // for the other component.
                if (columns.Length == 6)
                {
                    if (calculator.TuningCalculator.VleTuningVariable == TuningVariable.LiquidFractionComponent1 ||
                        calculator.TuningCalculator.VleTuningVariable == TuningVariable.VapourFractionComponent1)
                    {
                        //Expect weight, T, P, liquid composition, vapour composition, overall composition of component 1
                        if (!double.TryParse(columns[0], NumberStyles.Float, CultureInfo.InvariantCulture, out weight) || !double.TryParse(columns[1], NumberStyles.Float, CultureInfo.InvariantCulture, out temperature) ||
                            !double.TryParse(columns[2], NumberStyles.Float, CultureInfo.InvariantCulture, out pressure) || !double.TryParse(columns[3], NumberStyles.Float, CultureInfo.InvariantCulture, out liquidComposition1) ||
                            !double.TryParse(columns[4], NumberStyles.Float, CultureInfo.InvariantCulture, out vapourComposition1) || !double.TryParse(columns[5], NumberStyles.Float, CultureInfo.InvariantCulture, out overallComposition1))
                            continue;

                        liquidComposition2 = (1.0d - liquidComposition1);
                        vapourComposition2 = (1.0d - vapourComposition1);
                        overallComposition2 = (1.0d - overallComposition1);
                    }
                    else
                    {
                        //Expect weight, T, P, liquid composition, vapour composition, overall composition of component 2
                        if (calculator.TuningCalculator.VleTuningVariable != TuningVariable.LiquidFractionComponent2 &&
                            calculator.TuningCalculator.VleTuningVariable != TuningVariable.VapourFractionComponent2 ||
                            !double.TryParse(columns[0], NumberStyles.Float, CultureInfo.InvariantCulture, out weight) || !double.TryParse(columns[1], NumberStyles.Float, CultureInfo.InvariantCulture, out temperature) ||
                            !double.TryParse(columns[2], NumberStyles.Float, CultureInfo.InvariantCulture, out pressure) || !double.TryParse(columns[3], NumberStyles.Float, CultureInfo.InvariantCulture, out liquidComposition2) ||
                            !double.TryParse(columns[4], NumberStyles.Float, CultureInfo.InvariantCulture, out vapourComposition2) || !double.TryParse(columns[5], NumberStyles.Float, CultureInfo.InvariantCulture, out overallComposition2))
                            continue;

                        // This branch is used only for component-2 tuning variables. If the tuning
                        // variable is neither a component-1 nor a component-2 fraction, the
                        // condition above skips every six-cell line.
                        liquidComposition1 = (1.0d - liquidComposition2);
                        vapourComposition1 = (1.0d - vapourComposition2);
                        overallComposition1 = (1.0d - overallComposition2);
                    }
                }
                //Expect both components' liquid, vapour and overall composition. No assumptions required
                else if (columns.Length == 9)
                {
                    // Nine-cell rows must parse in full, in liquid, vapour, overall order with
                    // component 1 before component 2. Rows of any other width are skipped.
                    if (!double.TryParse(columns[0], NumberStyles.Float, CultureInfo.InvariantCulture, out weight) || !double.TryParse(columns[1], NumberStyles.Float, CultureInfo.InvariantCulture, out temperature) ||
                        !double.TryParse(columns[2], NumberStyles.Float, CultureInfo.InvariantCulture, out pressure) || !double.TryParse(columns[3], NumberStyles.Float, CultureInfo.InvariantCulture, out liquidComposition1) ||
                        !double.TryParse(columns[4], NumberStyles.Float, CultureInfo.InvariantCulture, out liquidComposition2) || !double.TryParse(columns[5], NumberStyles.Float, CultureInfo.InvariantCulture, out vapourComposition1) ||
                        !double.TryParse(columns[6], NumberStyles.Float, CultureInfo.InvariantCulture, out vapourComposition2) || !double.TryParse(columns[7], NumberStyles.Float, CultureInfo.InvariantCulture, out overallComposition1) ||
                        !double.TryParse(columns[8], NumberStyles.Float, CultureInfo.InvariantCulture, out overallComposition2))
                        continue;
                }
                else
                    continue;

                // Parsing reads dot decimals, whatever the current culture. The header line that ToString writes fails to
                // parse and is skipped, and so is any row with an empty cell.
                Items.Add(new TuningData(weight, temperature, pressure, liquidComposition1, liquidComposition2, vapourComposition1, vapourComposition2, overallComposition1, overallComposition2));
            }
        }

        /// <summary>
        /// Generates a string containing the dataset populated within the table, for un-tidy
        /// purposes. The string will be in exactly the same format as accepted by
        /// PopulateFromString.
        /// </summary>
        /// <returns>The string version of the dataset</returns>
        public override string ToString()
        {
            // Writes the header row and nine columns per non-empty row with the display
            // precision, in dot decimal format.
            return FormatDataset(true, value => double.IsNaN(value) ? string.Empty : value.ToString("G" + Validation.DisplayPrecision, CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// Calculates the liquid and vapour compositions of each row by a flash at its pressure,
        /// temperature and overall composition with the current VLE BIP; a phase the flash does not
        /// find gets NaN, and rows lacking an input are left as they are. Called from a worker
        /// (sender) it works on ItemsAsync, reporting progress and stopping when cancelled.
        /// </summary>
        /// <param name="sender">The worker requesting the calculation, or null if direct</param>
        /// <param name="e">Event args from the worker, or null if direct</param>
        public void CalculateCompositions(object sender = null, DoWorkEventArgs e = null)
        {
            IList<TuningData> items = sender != null ? ItemsAsync : Items;
            double calculatedBip = calculator.TuningCalculator.CurrentVleBip;
            var worker = sender as BackgroundWorker;

            for (int i = 0; i < items.Count; i++)
            {
                worker?.ReportProgress(100 * i / items.Count, new CalculationProgress($"Phase compositions: calculating point {i + 1} of {items.Count}", i, items.Count));
                if (Calculator.CheckCancellation(worker, e)) return;
                TuningData row = items[i];
                if (new[] { row.Temperature, row.Pressure, row.OverallComposition1, row.OverallComposition2 }.Any(double.IsNaN))
                    continue;
                var (x1, x2, y1, y2) = calculator.TuningCalculator.VleCalculatedCompositions(calculatedBip, row.Pressure, row.Temperature, row.OverallComposition1, row.OverallComposition2);
                // Each pair comes from the flash whole, so neither fraction is completed from the other.
                TuningData.UnitsUpdating = true;
                row.LiquidComposition1 = x1;
                row.LiquidComposition2 = x2;
                row.VapourComposition1 = y1;
                row.VapourComposition2 = y2;
                TuningData.UnitsUpdating = false;
            }
        }

        /// <summary>
        /// Saves the VLE dataset to a tab-delimited file using the existing nine-column format.
        /// </summary>
        /// <param name="fileName">The path of the file to write</param>
        public void Save(string fileName) => SaveDataset(fileName, true);

        /// <summary>
        /// Loads a tab-delimited VLE dataset using the existing format. A blank or missing file yields
        /// an empty, usable dataset.
        /// </summary>
        /// <param name="fileName">The path of the file to read</param>
        public void Load(string fileName) => LoadDataset(fileName, true);

        /// <summary>
        /// Replaces the dataset with a tab-delimited VLE table, using saved units for a sparse import.
        /// </summary>
        /// <param name="tsv">The tab-delimited table</param>
        public void ImportTsv(string tsv) => ImportDataset(tsv, true);
    }
}
