/*
 * Holds solid-formation (SFE) measurement rows and fills in a predicted solid-formation
 * temperature and solubility for each row using the current SFE BIP. Both calculations follow one
 * pattern. One public overload serves worker calls and another serves direct calls with a
 * CancellationToken. A private loop uses ItemsAsync for worker calls and Items otherwise,
 * reporting progress and checking cancellation around each point. Text input, export, saving,
 * loading and import reuse the base table's readers and writers with the five-column SFE layout.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Threading;
using ThermoFAST.Physical;

namespace ThermoFAST.Tuning
{
    /// <summary>
    /// Manages a SFE experimental dataset used for tuning and provides methods of calculating and
    /// comparing against experimental values.
    /// </summary>
    public class SfeDataTable : TuningDataTable
    {
        /// <summary>
        /// A constructor that defines the reference to the underlying calculator to be used.
        /// </summary>
        /// <param name="calculator">The driving calculator</param>
        public SfeDataTable(TFCalculator calculator) : base(calculator) { }

        /// <summary>
        /// Populates the data set from a string supplied from either the terminal or the graphical
        /// user interface. The string should contain 5 values in tab-separated format, with each row
        /// on a new line: (0) weight, (1) temperature, (2) pressure, (3) component 1 mole/mass
        /// fraction, (4) component 2 (solute) mole/mass fraction, (5) calculated temperature, (6)
        /// calculated solubility. All values must be
        /// numbers in dot decimal format, with no thousands delimiters.
        /// </summary>
        /// <param name="data">The data to populate the internal dataset from</param>
        public override void PopulateFromString(string data)
        {
            // Existing rows are removed before parsing, so a string with no valid lines leaves the
            // table empty.
            Clear();

            string[] lines = data.Split('\n');

            foreach (string line in lines)
            {
                string[] columns = line.Split('\t');

                // Parsing stops at the first line with fewer than five cells, so every later line
                // is ignored. A blank line, including one left by a trailing newline, ends the
                // read.
                if (columns.Length < 5)
                    return;

                double weight;
                double temperature;
                double pressure;
                double solute;
                double serve;

                // Parses dot decimals, whatever the current culture. A row where any of the first
                // five cells fails to parse is skipped silently, which also drops the header line
                // that ToString writes.
                if (double.TryParse(columns[0], NumberStyles.Float, CultureInfo.InvariantCulture, out weight))
                    if (double.TryParse(columns[1], NumberStyles.Float, CultureInfo.InvariantCulture, out temperature))
                        if (double.TryParse(columns[2], NumberStyles.Float, CultureInfo.InvariantCulture, out pressure))
                            if (double.TryParse(columns[3], NumberStyles.Float, CultureInfo.InvariantCulture, out solute))
                                if (double.TryParse(columns[4], NumberStyles.Float, CultureInfo.InvariantCulture, out serve))
                                {
                                    double calculatedTemperature = double.NaN;
                                    double calculatedSolubility = double.NaN;

                                    // Rows with fewer than seven cells get NaN calculated values.
                                    // With seven or more cells, both calculated cells must parse
                                    // or the row is dropped.
                                    if (columns.Length < 7 ||
                                        (double.TryParse(columns[5], NumberStyles.Float, CultureInfo.InvariantCulture, out calculatedTemperature) &&
                                         double.TryParse(columns[6], NumberStyles.Float, CultureInfo.InvariantCulture, out calculatedSolubility)))
                                        Items.Add(new TuningData(weight, temperature, pressure, solute, serve, calculatedTemperature, calculatedSolubility));
                                }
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
            // Values are written with the display precision rather than the G17 that Save uses,
            // in the dot decimal format that PopulateFromString reads.
            return FormatDataset(false, value => double.IsNaN(value) ? string.Empty : value.ToString("G" + Validation.DisplayPrecision, CultureInfo.InvariantCulture));
        }

		/// <summary>
        /// Calculates the calculated temperature for the dataset. If sender is specified, the
        /// function assumes that it has been called from a framework worker - if both sender and e
        /// are specified, the function will attempt to cancel the calculation, and will return true
        /// from CheckCancellation if DoWorkEventArgs.Result needs to be set. Otherwise, the function
        /// is assumed to be being called direct, and the temperature calculation is performed
        /// immediately.
        /// </summary>
        /// <param name="sender">The worker requesting the calculation, or null if direct</param>
        /// <param name="e">Event args from the worker, or null if direct</param>
        public void CalculateTemperature(object sender = null, DoWorkEventArgs e = null) => CalculateTemperature(sender, e, CancellationToken.None);

        /// <summary>
        /// Calculates the temperature for direct, non-worker calls.
        /// </summary>
        /// <param name="cancellationToken">Cooperative cancellation for direct calls</param>
        public void CalculateTemperature(CancellationToken cancellationToken) => CalculateTemperature(null, null, cancellationToken);

        /// <summary>
        /// Any non-null sender selects ItemsAsync, but progress and CancellationPending need it to
        /// be a BackgroundWorker. The BIP is read once, so every point uses the same value.
        /// Progress is an integer percentage: with 3 points it reports 0, 33 and 66 before each
        /// point and 33, 66 and 100 after.
        /// </summary>
        private void CalculateTemperature(object sender, DoWorkEventArgs e, CancellationToken cancellationToken)
        {
            bool async = sender != null;
            IList<TuningData> items = async ? ItemsAsync : Items;
            double calculatedBip = calculator.TuningCalculator.CurrentSfeBip;
            var worker = sender as BackgroundWorker;

            for (int i = 0; i < items.Count; i++)
            {
                // Before each point, cancellation is checked three ways: the worker's pending flag
                // (which also marks e as cancelled), Calculator.CheckCancellation, and the token,
                // which throws OperationCanceledException. Points already calculated keep their
                // new values.
                if (async && worker != null && worker.CancellationPending) { if (e != null) { e.Cancel = true; } return; }
                worker?.ReportProgress(100 * i / items.Count, new CalculationProgress($"Solid formation temperature: calculating point {i + 1} of {items.Count}", i, items.Count));
                if (Calculator.CheckCancellation(worker, e)) return;
                cancellationToken.ThrowIfCancellationRequested();
                TuningData tuningData = items[i];
                // Rows lacking what HasSfePredictionInputs requires get NaN instead of a
                // prediction.
                tuningData.CalculatedTemperature = tuningData.HasSfePredictionInputs
                    ? calculator.TuningCalculator.SfeCalculatedTemperature(calculatedBip, tuningData.Pressure, tuningData.LiquidComposition1, tuningData.LiquidComposition2, tuningData.Temperature)
                    : double.NaN;
                worker?.ReportProgress(100 * (i + 1) / items.Count, new CalculationProgress($"Solid formation temperature: completed point {i + 1} of {items.Count}", i + 1, items.Count));
                if (Calculator.CheckCancellation(worker, e)) return;
            }
        }

        /// <summary>
        /// Calculates the calculated solubility for the dataset. If sender is specified, the
        /// function assumes that it has been called from a framework worker - if both sender and e
        /// are specified, the function will attempt to cancel the calculation, and will return true
        /// from CheckCancellation if DoWorkEventArgs.Result needs to be set. Otherwise, the function
        /// is assumed to be being called direct, and the solubility calculation is performed
        /// immediately.
        /// </summary>
        /// <param name="sender">The worker requesting the calculation, or null if direct</param>
        /// <param name="e">Event args from the worker, or null if direct</param>
        public void CalculateSolubility(object sender = null, DoWorkEventArgs e = null) => CalculateSolubility(sender, e, CancellationToken.None);

        /// <summary>
        /// Calculates the solubility for direct, non-worker calls.
        /// </summary>
        /// <param name="cancellationToken">Cooperative cancellation for direct calls</param>
        public void CalculateSolubility(CancellationToken cancellationToken) => CalculateSolubility(null, null, cancellationToken);

        /// <summary>
        /// Same loop as CalculateTemperature, with the same list choice, progress steps and
        /// cancellation checks, but writing CalculatedSolubility.
        /// </summary>
        private void CalculateSolubility(object sender, DoWorkEventArgs e, CancellationToken cancellationToken)
        {
            bool async = sender != null;
            IList<TuningData> items = async ? ItemsAsync : Items;
            double calculatedBip = calculator.TuningCalculator.CurrentSfeBip;
            var worker = sender as BackgroundWorker;

            for (int i = 0; i < items.Count; i++)
            {
                if (async && worker != null && worker.CancellationPending) { if (e != null) { e.Cancel = true; } return; }
                worker?.ReportProgress(100 * i / items.Count, new CalculationProgress($"Solubility: calculating point {i + 1} of {items.Count}", i, items.Count));
                if (Calculator.CheckCancellation(worker, e)) return;
                cancellationToken.ThrowIfCancellationRequested();
                TuningData tuningData = items[i];
                // The argument order differs from SfeCalculatedTemperature: pressure, then
                // temperature, then the two liquid fractions.
                tuningData.CalculatedSolubility = tuningData.HasSfePredictionInputs
                    ? calculator.TuningCalculator.SfeCalculatedSolubility(calculatedBip, tuningData.Pressure, tuningData.Temperature, tuningData.LiquidComposition1, tuningData.LiquidComposition2)
                    : double.NaN;
                worker?.ReportProgress(100 * (i + 1) / items.Count, new CalculationProgress($"Solubility: completed point {i + 1} of {items.Count}", i + 1, items.Count));
                if (Calculator.CheckCancellation(worker, e)) return;
            }
        }

        /// <summary>
        /// Saves the SFE dataset to a tab-delimited file with a weight, temperature, pressure and
        /// two composition columns, each header naming its unit.
        /// </summary>
        /// <param name="fileName">The path of the file to write</param>
        public void Save(string fileName) => SaveDataset(fileName, false);

        /// <summary>
        /// Loads a tab-delimited SFE dataset using the existing format. A blank or missing file yields
        /// an empty, usable dataset.
        /// </summary>
        /// <param name="fileName">The path of the file to read</param>
        public void Load(string fileName) => LoadDataset(fileName, false);

        /// <summary>
        /// Replaces the dataset with a tab-delimited SFE table, using saved units for a sparse import.
        /// </summary>
        /// <param name="tsv">The tab-delimited table</param>
        public void ImportTsv(string tsv) => ImportDataset(tsv, false);
    }
}
