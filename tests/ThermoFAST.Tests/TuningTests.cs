/*
 * Tests the tuning of one binary interaction parameter (kij) against solid–fluid equilibrium (SFE)
 * and vapour–liquid equilibrium (VLE) datasets. They check saving, loading, importing and pasting
 * across units and cultures, filling predicted columns, grid search, and storing the result.
 * Calculator builds a two-component mixture and sets the tuning components from it. RunAsync runs
 * a calculation between BeforeAsync and AfterAsync, the way the view's runner does. AddVleRows
 * makes VLE rows from the model at a known kij, so a grid search over those rows should find that
 * same kij. Tests that call the DLL hold DllOperation.Enter for their whole body.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using ThermoFAST.Physical;
using ThermoFAST.PureFluid;
using ThermoFAST.Tuning;
using Xunit;

namespace ThermoFAST.Tests
{
    public class TuningTests
    {
        /// <summary>
        /// A controller whose mixture holds the two components, chosen for tuning as TuningView's
        /// Prepare does.
        /// </summary>
        private static TFCalculator Calculator(string component1, string component2)
        {
            var calculator = new TFCalculator(null, null);
            calculator.UserMixture.AddComponent(BuiltinComponent.FromName(component1), 0.5, false);
            calculator.UserMixture.AddComponent(BuiltinComponent.FromName(component2), 0.5, false);
            // CompleteAdding and RefreshUserMixtureState run before the items are read, so
            // Component1 and Component2 come from the finished mixture.
            calculator.UserMixture.CompleteAdding();
            calculator.RefreshUserMixtureState();
            calculator.TuningCalculator.Component1 = calculator.UserMixture.Items[0].FluidComponent;
            calculator.TuningCalculator.Component2 = calculator.UserMixture.Items[1].FluidComponent;
            return calculator;
        }

        /// <summary>Runs a calculation as TuningView's modal runner does: on row copies, through a worker.</summary>
        private static void RunAsync(Tuning.Calculator tuning, Action<object, DoWorkEventArgs> calculate)
        {
            tuning.BeforeAsync();
            // The calculation runs on this thread with a fresh worker, so the test waits for it.
            // AfterAsync then runs only once the calculation has ended.
            calculate(new BackgroundWorker { WorkerReportsProgress = true, WorkerSupportsCancellation = true }, new DoWorkEventArgs(null));
            tuning.AfterAsync();
        }

        /// <summary>Liquid, vapour and overall rows at 3 MPa made by the model at kij.</summary>
        private static void AddVleRows(TFCalculator calculator, double kij)
        {
            var tuning = calculator.TuningCalculator;
            // Clearing first leaves exactly the three generated rows.
            tuning.VleDataTable.Clear();
            foreach (var (t, z1) in new[] { (230.0, 0.4), (250.0, 0.5), (270.0, 0.6) })
            {
                // Each row gets the model's liquid and vapour compositions at this kij, 3 MPa and
                // the row's temperature and feed. The data therefore match the model exactly at
                // kij.
                var (x1, x2, y1, y2) = tuning.VleCalculatedCompositions(kij, 3, t, z1, 1 - z1);
                tuning.VleDataTable.Add(new TuningData(1, t, 3, x1, x2, y1, y2, z1, 1 - z1));
            }
        }

        [Fact]
        public void SfeDatasetSavedWithUnitsLoadsBackInOtherUnits()
        {
            var calculator = Calculator("Methane", "Carbon Dioxide");
            var table = calculator.TuningCalculator.SfeDataTable;
            table.Clear();
            table.Add(new TuningData(1, 170, 2, 0.99, 0.01));
            table.Add(new TuningData(2, 190, 3, 0.95, 0.05));
            // The rows are copied before the units change, so the expected values stay in the
            // first units.
            var rows = table.Items.Select(row => row.Copy()).ToArray();
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".txt");
            try
            {
                table.Save(path);
                // The header records each column's unit, here K, MPa and mol mol⁻¹.
                Assert.Equal("Weight\tTemperature / K\tPressure / MPa\tComponent 1 Fraction / mol mol⁻¹\tComponent 2 Fraction / mol mol⁻¹",
                    File.ReadLines(path).First());

                // After switching to °C and bar, the same file reads back converted: 170 K becomes
                // -103.15 °C, and 2 MPa becomes 20 bar.
                calculator.UserUnits.TemperatureUnit = Unit.DegreesCelsius;
                calculator.UserUnits.PressureUnit = Unit.Bars;
                table.Clear();
                table.Load(path);
            }
            finally
            {
                File.Delete(path);
            }

            Assert.Empty(calculator.Messages);
            Assert.Equal(rows.Length, table.Items.Count);
            for (int i = 0; i < rows.Length; i++)
            {
                var row = table.Items[i];
                Assert.Equal(rows[i].Weight, row.Weight);
                Assert.Equal(rows[i].Temperature - 273.15, row.Temperature, 1e-9);
                Assert.Equal(rows[i].Pressure * 10, row.Pressure, 1e-9);
                Assert.Equal(rows[i].LiquidComposition1, row.LiquidComposition1);
                Assert.Equal(rows[i].LiquidComposition2, row.LiquidComposition2, 1e-12);
            }
        }

        [Fact]
        public void SfeDatasetImportedInOtherUnitsIsSavedUnderItsOwnUnits()
        {
            var table = Calculator("Methane", "Carbon Dioxide").TuningCalculator.SfeDataTable;
            // The header gives °C and bar, so -100 and 20 are read in those units.
            table.ImportTsv("Weight\tTemperature / °C\tPressure / bar\tComponent 1 Fraction / mol mol⁻¹\tComponent 2 Fraction / mol mol⁻¹\n1\t-100\t20\t0.99\t0.01");
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".txt");
            try
            {
                table.Save(path);
                table.Load(path);
            }
            finally
            {
                File.Delete(path);
            }

            // After saving and loading, the row still reads -100 and 20.
            Assert.Equal(-100, Assert.Single(table.Items).Temperature, 1e-9);
            Assert.Equal(20, table.Items[0].Pressure, 1e-9);
        }

        [Fact]
        public void PastedDatasetsReadDotDecimalsAndTheirOwnCopyInAnyCulture()
        {
            var tuning = Calculator("Methane", "Carbon Dioxide").TuningCalculator;
            var culture = System.Globalization.CultureInfo.CurrentCulture;
            try
            {
                // German culture uses a comma as the decimal mark. The pasted text uses dots, and
                // each table's own ToString output is pasted back.
                System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
                tuning.SfeDataTable.PopulateFromString("1\t170.5\t2\t0.99\t0.01");
                tuning.SfeDataTable.PopulateFromString(tuning.SfeDataTable.ToString());
                tuning.VleDataTable.PopulateFromString("1\t230.5\t3\t0.2\t0.8\t0.3\t0.7\t0.25\t0.75");
                tuning.VleDataTable.PopulateFromString(tuning.VleDataTable.ToString());
            }
            finally
            {
                System.Globalization.CultureInfo.CurrentCulture = culture;
            }

            // Single shows that pasting a second time replaces the rows rather than adding to
            // them.
            Assert.Equal(170.5, Assert.Single(tuning.SfeDataTable.Items).Temperature);
            Assert.Equal(230.5, Assert.Single(tuning.VleDataTable.Items).Temperature);
            Assert.Equal(0.25, tuning.VleDataTable.Items[0].OverallComposition1);
        }

        [Fact]
        public void SfeCalculateTemperatureAndSolubilityFillThePredictedColumns()
        {
            // The DLL is held for the whole test, and released when operation is disposed.
            using var operation = DllOperation.Enter();
            var calculator = Calculator("Methane", "Carbon Dioxide");
            var tuning = calculator.TuningCalculator;
            tuning.SfeDataTable.Clear();
            tuning.SfeDataTable.Add(new TuningData(1, 150, 2, 0.99, 0.01));

            RunAsync(tuning, tuning.SfeDataTable.CalculateTemperature);
            RunAsync(tuning, tuning.SfeDataTable.CalculateSolubility);

            var row = Assert.Single(tuning.SfeDataTable.Items);
            Assert.InRange(row.CalculatedTemperature, 80, 216.59);
            Assert.InRange(row.CalculatedSolubility, 1e-6, 1);
            // The residual is the calculated value minus the measured one: a calculated 140 K
            // against 150 K gives -10.
            Assert.Equal(row.CalculatedTemperature - 150, row.TemperatureResidual);
            Assert.Empty(calculator.Messages);
        }

        [Fact]
        public void LargerSfeKijLowersCarbonDioxideSolubilityAndRaisesItsFreezeOutInLiquidAndVapourMethane()
        {
            using var operation = DllOperation.Enter();
            var tuning = Calculator("Methane", "Carbon Dioxide").TuningCalculator;

            // Liquid methane at 3 MPa and 130 K; vapour at 0.1 MPa and 150 K.
            foreach (var (p, t, z) in new[] { (3.0, 130.0, 0.05), (0.1, 150.0, 0.001) })
            {
                // For each state, kij 0.01 must give a lower solubility than kij 0, and a
                // freeze-out temperature between 0.1 and 10 higher.
                Assert.True(tuning.SfeCalculatedSolubility(0.01, p, t, 0.99, 0.01) < tuning.SfeCalculatedSolubility(0, p, t, 0.99, 0.01));
                Assert.InRange(tuning.SfeCalculatedTemperature(0.01, p, 1 - z, z, t) - tuning.SfeCalculatedTemperature(0, p, 1 - z, z, t), 0.1, 10);
            }
        }

        [Fact]
        public void VleCalculateCompositionFillsLiquidAndVapour()
        {
            using var operation = DllOperation.Enter();
            var calculator = Calculator("Methane", "Propane");
            calculator.UserUnits.TemperatureUnit = Unit.DegreesCelsius;
            calculator.UserUnits.PressureUnit = Unit.Bars;
            var table = calculator.TuningCalculator.VleDataTable;
            table.Clear();
            // The NaN compositions are left for CalculateCompositions to fill. In the units set
            // above, -23.15 °C and 30 bar are 250 K and 3 MPa.
            table.Add(new TuningData(1, -23.15, 30, double.NaN, double.NaN, double.NaN, double.NaN, 0.5, 0.5));

            RunAsync(calculator.TuningCalculator, table.CalculateCompositions);

            var row = Assert.Single(table.Items);
            Assert.InRange(row.LiquidComposition1, 0.01, 0.5);
            Assert.InRange(row.VapourComposition1, 0.5, 0.99);
            // Each phase's two fractions must add up to 1.
            Assert.Equal(1, row.LiquidComposition1 + row.LiquidComposition2, 12);
            Assert.Equal(1, row.VapourComposition1 + row.VapourComposition2, 12);
        }

        [Fact]
        public void GridSearchFindsTheKijTheDataWereMadeWithAndSaveBipStoresIt()
        {
            using var operation = DllOperation.Enter();
            var calculator = Calculator("Methane", "Propane");
            var tuning = calculator.TuningCalculator;
            tuning.DataType = DataType.VapourLiquidEquilibrium;
            tuning.VleTuningVariable = TuningVariable.LiquidAndVapourFractionsComponent1;
            AddVleRows(calculator, 0.05);
            // 21 points from -0.5 to 0.5 are 0.05 apart, so 0.05, the value the rows were made
            // with, is one of the grid points.
            tuning.GridSearchBipMin = -0.5;
            tuning.GridSearchBipMax = 0.5;
            tuning.GridSearchBipCount = 21;

            RunAsync(tuning, tuning.RunGridSearch);

            Assert.Equal(0.05, tuning.OptimalBip, 9);
            // The uncertainty equals one grid step, 0.05.
            Assert.Equal(0.05, tuning.OptimalBipUncertainty, 12);
            Assert.Equal(21, tuning.GridSearchBipErrorTable.Count);
            Assert.True(tuning.GridSearchBipErrorTable.Items.All(point => point.Error >= tuning.ObjectiveFunctionMinimum));

            // Save BIP with "Add to Mixture", as BipSaveWindow does for VLE data.
            Assert.True(calculator.TrySetDllUserFeed());
            calculator.UserMixture.CubicBipVle.Get(tuning.Component1, tuning.Component2).Set(new Bip.BipCoefficients(tuning.OptimalBip, 0, 0, 0));
            calculator.UserMixture.CubicBipVle.UpdateOverridesLookup();
            Assert.Equal(tuning.OptimalBip, tuning.CurrentBip);
            Assert.Equal(tuning.OptimalBip, Assert.Single(calculator.UserMixture.CubicBipVle.Overrides).Value.K1);
        }

        [Fact]
        public void VleFractionalSquaredObjectiveSquaresTheRelativeDeviation()
        {
            using var operation = DllOperation.Enter();
            var calculator = Calculator("Methane", "Propane");
            var tuning = calculator.TuningCalculator;
            tuning.DataType = DataType.VapourLiquidEquilibrium;
            tuning.VleTuningVariable = TuningVariable.LiquidFractionComponent1;
            tuning.ObjectiveFunctionType = ObjectiveFunctionType.SumOfFractionalSquaredDeviations;
            AddVleRows(calculator, 0.05);
            // Both grid points are away from the 0.05 the data were made with, so both errors are
            // nonzero.
            tuning.GridSearchBipMin = 0.15;
            tuning.GridSearchBipMax = 0.25;
            tuning.GridSearchBipCount = 2;

            // RunGridSearch is called directly here, without RunAsync.
            tuning.RunGridSearch();

            // Each point's error must equal the sum over rows of ((calculated x1 − measured x1) /
            // measured x1)², worked out again here from VleCalculatedCompositions.
            Assert.All(tuning.GridSearchBipErrorTable.Items, point => Assert.Equal(tuning.VleDataTable.Items.Sum(row =>
                Math.Pow((tuning.VleCalculatedCompositions(point.Bip, 3, row.Temperature, row.OverallComposition1, row.OverallComposition2).Item1
                    - row.LiquidComposition1) / row.LiquidComposition1, 2)), point.Error, 12));
        }

        [Fact]
        public void SfeRowMissingAValueIsLeftOutOfPredictionsAndObjective()
        {
            using var operation = DllOperation.Enter();
            var calculator = Calculator("Methane", "Carbon Dioxide");
            var tuning = calculator.TuningCalculator;
            tuning.SfeTuningVariable = TuningVariable.Solubility;
            tuning.GridSearchBipCount = 5;
            tuning.SfeDataTable.Clear();
            tuning.SfeDataTable.Add(new TuningData(1, 150, 2, 0.99, 0.01));
            tuning.RunGridSearch();
            var complete = tuning.GridSearchBipErrorTable.Items.Select(point => point.Error).ToArray();

            // The added row has weight 5 and a NaN pressure. The errors staying equal to those of
            // the single complete row shows that the row is left out, whatever its weight.
            tuning.SfeDataTable.Add(new TuningData(5, 160, double.NaN, 0.98, 0.02));
            tuning.RunGridSearch();
            tuning.SfeDataTable.CalculateSolubility();

            Assert.Equal(complete, tuning.GridSearchBipErrorTable.Items.Select(point => point.Error));
            Assert.All(complete, error => Assert.False(double.IsNaN(error)));
            // The incomplete row gets no predicted solubility, while the complete row does.
            Assert.True(double.IsNaN(tuning.SfeDataTable.Items[1].CalculatedSolubility));
            Assert.False(double.IsNaN(tuning.SfeDataTable.Items[0].CalculatedSolubility));
        }
    }
}
