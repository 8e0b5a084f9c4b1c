/*
 * Drives the path calculators for solid formation over a constant-pressure cooling path, for a
 * methane and n-hexadecane mixture. Each test sets up the mixture and path through the shared
 * SolidCalculator settings, then clears, runs and updates one curve calculator before checking its
 * table. The checks cover precipitated solid, solubility, freezing propensity and per-phase
 * properties against the cooling trend. The last test checks how a path with no span, a single
 * point, or no component able to freeze is handled.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using ThermoFAST.PureFluid;
using Xunit;

namespace ThermoFAST.Tests
{
    public class SolidCurveTests
    {
        /// <summary>Methane and n-hexadecane, the hexadecane free to freeze, on a path cooling from 300 K to 250 K at 1 MPa.</summary>
        private static TFCalculator Calculator(bool methaneCanFreeze = false)
        {
            var calculator = new TFCalculator(null, null);
            // Methane can freeze only when asked, so most tests have exactly one solid former.
            calculator.UserMixture.AddComponent(BuiltinComponent.FromName("Methane"), 0.3, methaneCanFreeze);
            calculator.UserMixture.AddComponent(BuiltinComponent.FromName("n-Hexadecane"), 0.7, true);
            calculator.UserMixture.CompleteAdding();
            var path = calculator.SolidCalculator;
            // Equal minimum and maximum pressures make the path isobaric. The path runs from the
            // "minimum" temperature of 300 K to the "maximum" of 250 K, which is why the last row
            // is at 250 K.
            path.SolidFormationMinPressure = path.SolidFormationMaxPressure = 1;
            path.SolidFormationMinTemperature = 300;
            path.SolidFormationMaxTemperature = 250;
            // The Run helper below expects one progress report for each of these 11 points.
            path.SolidFormationPointCount = 11;
            return calculator;
        }

        /// <summary>
        /// This binds a path calculator's clear, run and update methods to the general Run helper.
        /// </summary>
        private static void Run(TFCalculator controller, Solid.PathCalculator<double[]> calculator) => Run(controller, calculator.ClearOutputs, calculator.Run, calculator.UpdateOutputData);

        private static void Run(TFCalculator controller, System.Action clear, System.Action<CancellationToken, System.Action<CalculationProgress>> run, System.Action update)
        {
            var progress = new List<CalculationProgress>();
            // Outputs are cleared first and copied out only after the run, so the tables reflect
            // this run alone. Progress is collected into a list without cancellation.
            clear();
            run(CancellationToken.None, progress.Add);
            update();
            Assert.Empty(controller.Messages);
            Assert.Equal(11, progress.Count);
        }

        private static void AssertFallsAsTemperatureFalls(IList<double> values)
        {
            // Values must not rise from one point to the next as the path cools, and the last must
            // be strictly below the first, so a flat curve fails.
            for (int i = 1; i < values.Count; i++) Assert.True(values[i] <= values[i - 1], $"point {i}: {values[i]} after {values[i - 1]}");
            Assert.True(values[^1] < values[0]);
        }

        [Fact]
        public void PrecipitatedSolidRisesAsTemperatureFalls()
        {
            var controller = Calculator();
            var calculator = controller.PrecipitationCurveCalculator;
            Run(controller, calculator);
            Assert.True(calculator.OutputValid);
            var rows = calculator.PrecipitationCurveDataTable.Items;
            Assert.Equal(0, rows[0].SolidPercentComposition);
            // Negating the solid percentages turns "rises as it cools" into the falling check.
            AssertFallsAsTemperatureFalls(rows.Select(row => -row.SolidPercentComposition).ToList());
            // Mole percent of the feed: at most the hexadecane's 70 %.
            Assert.InRange(rows[^1].SolidPercentComposition, 10, 70);
            Assert.Equal(250, rows[^1].Temperature, 9);
        }

        [Fact]
        public void SoluteSolubilityFallsAsTemperatureFalls()
        {
            var controller = Calculator();
            // Index 1 is n-hexadecane, the component that can freeze.
            controller.UserMixture.Solute = controller.UserMixture.Items[1];
            var calculator = controller.SolubilityCurveCalculator;
            Run(controller, calculator);
            Assert.True(calculator.OutputValid);
            var solubility = calculator.SolubilityCurveDataTable.Items.Select(row => row.Solubility).ToList();
            AssertFallsAsTemperatureFalls(solubility);
            // Every solubility must be positive and at most 1.
            Assert.All(solubility, value => Assert.InRange(value, 1e-12, 1));
        }

        [Fact]
        public void FreezingPropensityGivesOneCurvePerSolidFormer()
        {
            // With methane allowed to freeze, both components are solid formers and each one gets
            // a propensity column.
            var controller = Calculator(methaneCanFreeze: true);
            var calculator = controller.FreezingPropensityCalculator;
            Run(controller, calculator);
            var table = calculator.FreezingPropensityDataTable;
            Assert.Equal(new[] { "Methane", "n-Hexadecane" }, table.ComponentNames);
            Assert.Equal(4, table.ColumnNames.Length);
            Assert.All(table.Items, row => Assert.Equal(2, row.Propensities.Length));
            // Methane, far above its melting point, stays fluid; the hexadecane turns to freezing on cooling.
            Assert.All(table.Items, row => Assert.True(row.Propensities[0] < 0));
            // The hexadecane changes sign between the first point at 300 K and the last at 250 K.
            Assert.True(table.Items[0].Propensities[1] < 0 && table.Items[^1].Propensities[1] > 0);
        }

        [Fact]
        public void PhasePropertiesGiveTheSelectedPropertyOfEachPhasePresent()
        {
            var controller = Calculator();
            var calculator = controller.PhasePropertiesCalculator;
            // The property list is refreshed before the run, so that a property is selected when
            // the values are computed.
            calculator.RefreshProperties();
            Run(controller, calculator.ClearOutputs, calculator.Run, calculator.UpdateOutputData);
            Assert.True(calculator.OutputValid);
            Assert.Equal(new[] { "Vapour", "Liquid", "Solid n-Hexadecane" }, calculator.PhaseNames);
            Assert.Equal("Density / kmol m⁻³", calculator.PropertyLabel);
            // A value for each phase present, none (NaN) for one absent: vapour and liquid at 300 K; at
            // 250 K the hexadecane has frozen out of the liquid.
            Assert.All(calculator.Items, row => Assert.All(row.Values, value => Assert.True(double.IsNaN(value) || value > 0)));
            double[] warm = calculator.Items[0].Values, cold = calculator.Items[^1].Values;
            // At 300 K, vapour density is below a fifth of liquid density and there is no solid.
            // At 250 K the vapour is compared with the solid instead, and the liquid has none.
            Assert.True(warm[0] < warm[1] / 5 && double.IsNaN(warm[2]));
            Assert.True(cold[0] < cold[2] / 5 && double.IsNaN(cold[1]));

            // Choosing another property updates the label and the row values without another Run.
            calculator.SelectedProperty = calculator.Properties.Single(property => property.Name == "Enthalpy");
            Assert.Equal("Enthalpy / J mol⁻¹", calculator.PropertyLabel);
            // The solid hexadecane lies below its ideal gas by the enthalpies of vaporisation and fusion.
            Assert.InRange(calculator.Items[^1].Values[2], -150000, -100000);
        }

        [Fact]
        public void BadPathOrNoSolidFormerIsRefused()
        {
            var controller = Calculator();
            var path = controller.SolidCalculator;
            var calculator = controller.PrecipitationCurveCalculator;
            // Equal start and end temperatures with 11 points leave no span to divide, so the run
            // is refused with a single message. A null progress callback is accepted here.
            path.SolidFormationMaxTemperature = path.SolidFormationMinTemperature;
            calculator.Run(CancellationToken.None, null);
            calculator.UpdateOutputData();
            Assert.False(calculator.OutputValid);
            Assert.Contains("must differ", Assert.Single(controller.Messages).Body);

            // One point needs no span.
            controller.Messages.Clear();
            // The temperatures are still equal, so a single point is the only count that passes.
            path.SolidFormationPointCount = 1;
            calculator.Run(CancellationToken.None, null);
            calculator.UpdateOutputData();
            Assert.True(calculator.OutputValid);
            Assert.Single(calculator.PrecipitationCurveDataTable.Items);

            // With freezing turned off for every component, the run is refused because no
            // component can freeze.
            controller.UserMixture.ToggleSolidFormation(false);
            calculator.Run(CancellationToken.None, null);
            calculator.UpdateOutputData();
            Assert.False(calculator.OutputValid);
            Assert.Contains("can freeze", Assert.Single(controller.Messages).Body);
        }
    }
}
