/*
 * Runs the equilibrium hydrogen calculator across a temperature range and checks three things: the
 * ortho and para fractions of its rows, that row temperatures follow the user's unit, and that too
 * few points give an error message instead of output.
 */
using System.Linq;
using ThermoFAST.Message;
using Xunit;

namespace ThermoFAST.Tests
{
    public class EquilibriumHydrogenTests
    {
        [Fact]
        public void EquilibriumHydrogenIsAQuarterParaAtRoomTemperatureAndMostlyParaAt20K()
        {
            var controller = new TFCalculator(TFCalculator.HostApplication.Desktop);
            var calculator = controller.EquilibriumHydrogenCalculator;
            calculator.MinTemperature = 20;
            calculator.MaxTemperature = 298.15;
            // With two points the table holds just the two ends, so First is 20 K and Last is
            // 298.15 K.
            calculator.Points = 2;
            calculator.Run();

            Assert.True(calculator.OutputValid);
            var cold = calculator.EquilibriumHydrogenDataTable.First();
            var room = calculator.EquilibriumHydrogenDataTable.Last();
            Assert.InRange(cold.ParaFraction, 0.99, 1);
            Assert.InRange(room.ParaFraction, 0.24, 0.26);
            Assert.Equal(1, room.OrthoFraction + room.ParaFraction, 12);

            // Temperatures read in the user's unit, also after it changes.
            controller.UserUnits.TemperatureUnit = Physical.Unit.DegreesCelsius;
            // The row was read before the unit change, yet it now reports 20 K as −253.15 °C, so
            // temperatures are converted when read.
            Assert.Equal(20 - 273.15, cold.Temperature, 9);
        }

        [Fact]
        public void TooFewPointsLeaveAnErrorAndNoOutput()
        {
            var controller = new TFCalculator(TFCalculator.HostApplication.Desktop);
            controller.EquilibriumHydrogenCalculator.Points = 1;
            controller.EquilibriumHydrogenCalculator.Run();

            Assert.False(controller.EquilibriumHydrogenCalculator.OutputValid);
            Assert.Empty(controller.EquilibriumHydrogenCalculator.EquilibriumHydrogenDataTable);
            Assert.IsType<Error>(Assert.Single(controller.Messages));
        }
    }
}
