/*
 * Drives the flash calculator the way the main window does. A test chooses the feed with Compose,
 * sets the user's units on the controller, then sets the calculation type and inputs through
 * Calculator properties, checks IsValid, calls Run and reads the output tables. Results of one
 * flash feed the next: Overall turns the per-phase table of a PT flash into whole-feed enthalpy,
 * entropy, density or internal energy, and later PH, PS, TD and UD flashes must recover that
 * flash's pressure and temperature. The same calculator also covers mass balance, unit conversion
 * of found values, the HYDRATES calculator's hydrate table and refused inputs.
 */
using System;
using System.Linq;
using ThermoFAST.Flash;
using ThermoFAST.Message;
using ThermoFAST.Physical;
using Xunit;

namespace ThermoFAST.Tests
{
    /// <summary>
    /// The FLASH tab's calculator as the main window drives it: the type and inputs set through
    /// its properties in the user's units, then IsValid, Run and the output tables.
    /// </summary>
    [Collection("UserData")]
    public class FlashTests : UserDataTest
    {
        /// <summary>
        /// xUnit builds a new class instance for each test, so this field is read from controller
        /// afresh each time. The UserData collection keeps these tests from running in parallel
        /// with the others in that collection.
        /// </summary>
        private readonly Calculator flash;

        /// <summary>Methane and n-pentane, half and half, chosen as on the Fluid and Composition tabs.</summary>
        public FlashTests()
        {
            flash = controller.FlashCalculator;
        }

        /// <summary>
        /// NaN marks an input to leave alone, so a test can set only pressure or only temperature
        /// and keep the rest from the previous flash. The failure text of the last assertion joins
        /// every controller message, so a failed flash shows why.
        /// </summary>
        private void Run(CalculationType type, double p = double.NaN, double t = double.NaN)
        {
            flash.CalculationType = type;
            if (!double.IsNaN(p)) flash.Pressure = p;
            if (!double.IsNaN(t)) flash.Temperature = t;
            Assert.True(flash.IsValid);
            flash.Run();
            Assert.True(flash.OutputValid, string.Join("; ", controller.Messages.Select(m => m.Body)));
        }

        /// <summary>A property of the whole feed from the per-phase table, weighted by mole or mass fraction.</summary>
        private double Overall(string property, bool byMass, bool reciprocal = false)
        {
            // Takes the per-phase row whose name-with-unit begins with the property name. Index k
            // then pairs each phase value with the same phase's amount, so both tables must list
            // phases in the same order.
            var values = flash.PhasePropertiesOutput.Items.Single(row => row.NameWithUnit.StartsWith(property)).Values;
            var amounts = flash.PhaseAmountsOutput.Items.Select(row => byMass ? row.MassFraction : row.MoleFraction).ToArray();
            // Without reciprocal this gives Σ aₖvₖ. With it the result is 1/Σ(aₖ/vₖ), the right
            // mix for density: half the mass at 100 and half at 500 gives 1/(0.005 + 0.001) ≈
            // 166.7, not 300.
            double sum = amounts.Select((a, k) => reciprocal ? a / values[k] : a * values[k]).Sum();
            return reciprocal ? 1 / sum : sum;
        }

        [Fact]
        public void PtFlash_SplitsTheFeedIntoPhasesThatBalanceIt()
        {
            // Compose comes first, then the units change, so 20 and 26.85 are read as bar and °C,
            // that is 2 MPa and 300 K.
            Compose(("Methane", 0.5), ("n-Pentane", 0.5));
            controller.UserUnits.PressureUnit = Unit.Bars;
            controller.UserUnits.TemperatureUnit = Unit.DegreesCelsius;
            Run(CalculationType.FlashPT, 20, 26.85);

            // Amount rows come vapour first, so amounts[0] is the vapour fraction and amounts[1]
            // the liquid fraction.
            var amounts = flash.PhaseAmountsOutput.Items.Select(row => row.MoleFraction).ToArray();
            Assert.Equal(new[] { "Vapour", "Liquid" }, flash.PhaseAmountsOutput.Items.Select(row => row.Phase));
            Assert.InRange(amounts[0], 0.05, 0.95);
            Assert.Equal(1, amounts.Sum(), 9);
            // Each composition row holds the feed fraction followed by one fraction per phase. The
            // feed must equal the amount-weighted sum, for example z = V·y + L·x.
            foreach (var row in flash.PhaseCompositionOutput.Items)
                Assert.Equal(row.Fractions[0], amounts[0] * row.Fractions[1] + amounts[1] * row.Fractions[2], 9);
            Assert.Equal(flash.FugacityOutput.Items[0].Fugacity, 20 * flash.PhaseCompositionOutput.Items[0].Fractions[1], 6);
            Assert.False(flash.HaveHydratePhase);
        }

        [Fact]
        public void PtFlashOnAMassBasis_TakesTheAmountsAsMassFractions()
        {
            // The SI academic unit set is applied before Compose. The first component's feed
            // fraction then reads back as the 0.5 that was entered.
            controller.UserUnits.SetUnits(UnitSet.SIAcademicUnits);
            Compose(("Methane", 0.5), ("n-Pentane", 0.5));
            Run(CalculationType.FlashPT, 20, 26.85);
            Assert.Equal(0.5, flash.PhaseCompositionOutput.Items[0].Fractions[0], 9);
            // The PH flash is given 0 as its temperature, so the 26.85 it must report is found
            // from the mass-weighted enthalpy, not kept from the PT flash.
            flash.Enthalpy = Overall("Enthalpy", true);
            Run(CalculationType.FlashPH, 20, 0);
            Assert.Equal(26.85, flash.Temperature, 4);
        }

        [Fact]
        public void PtFlashInsideTheHydrateRegion_ReportsTheHydratePhase()
        {
            // With this feed at 10 and 275 in the default units, the flash reports a hydrate
            // phase. The balance check therefore sums over every phase column instead of assuming
            // two.
            Compose(("Methane", 0.3), ("Water", 0.7));
            Run(CalculationType.FlashPT, 10, 275);
            Assert.True(flash.HaveHydratePhase);
            var amounts = flash.PhaseAmountsOutput.Items.Select(row => row.MoleFraction).ToArray();
            Assert.Equal(1, amounts.Sum(), 9);
            foreach (var row in flash.PhaseCompositionOutput.Items)
                Assert.Equal(row.Fractions[0], amounts.Select((a, k) => a * row.Fractions[k + 1]).Sum(), 9);

            // The HYDRATES tab's table of the same hydrate, at its formation temperature.
            var hydrates = controller.HydrateCalculator;
            // The HYDRATES calculator gets the same pressure of 10 and is run. Its property table
            // must print exactly as the flash's hydrate table does.
            hydrates.Pressure = 10;
            hydrates.Run();
            Assert.Equal(hydrates.HydratePropertiesOutput.ToString(), flash.HydratePropertiesOutput.ToString());
        }

        [Fact]
        public void UnitChange_ConvertsTheFoundPressureAndTemperature()
        {
            Compose(("Methane", 0.3), ("Water", 0.7));
            controller.UserUnits.PressureUnit = Unit.Bars;
            // The bubble pressure found at 300 is stored in bar. Switching to MPa must convert the
            // stored value, so 25 bar would read back as 2.5.
            Run(CalculationType.BubbleP, t: 300);
            double bar = flash.Pressure;
            controller.UserUnits.PressureUnit = Unit.Megapascals;
            Assert.Equal(bar / 10, flash.Pressure, 9);

            var hydrates = controller.HydrateCalculator;
            hydrates.Pressure = 10;
            hydrates.Run();
            // The hydrate temperature is read in kelvin, the unit still in force. It must drop by
            // 273.15 once the unit becomes °C.
            double kelvin = hydrates.Temperature;
            controller.UserUnits.TemperatureUnit = Unit.DegreesCelsius;
            Assert.Equal(kelvin - 273.15, hydrates.Temperature, 9);
        }

        [Fact]
        public void BubbleAndDewPoints_BoundTheTwoPhaseRegion()
        {
            Compose(("Methane", 0.5), ("n-Pentane", 0.5));
            // At a fixed 300 the dew pressure must lie above 0.01 and below the bubble pressure.
            // Feeding that bubble pressure into BubbleT must give 300 again to four places.
            Run(CalculationType.BubbleP, t: 300);
            double bubbleP = flash.Pressure;
            Run(CalculationType.DewP, t: 300);
            Assert.InRange(flash.Pressure, 0.01, bubbleP);

            Run(CalculationType.BubbleT, p: bubbleP);
            Assert.Equal(300, flash.Temperature, 4);
            double bubbleT = flash.Temperature;
            // DewT at the same pressure must give a higher temperature than the bubble point, and
            // its liquid amount must be exactly zero.
            Run(CalculationType.DewT, p: bubbleP);
            Assert.True(flash.Temperature > bubbleT);
            Assert.Equal(0, flash.PhaseAmountsOutput.Items.Single(row => row.Phase == "Liquid").MoleFraction);
        }

        [Fact]
        public void VapourFractionFlashes_FindTheTemperatureOrPressureOfHalfVapour()
        {
            Compose(("Methane", 0.5), ("n-Pentane", 0.5));
            // Quality is the target vapour mole fraction, read back from the first amount row. PQ
            // at 2 finds a temperature, and TQ at that temperature must return the pressure 2.
            flash.Quality = 0.5;
            Run(CalculationType.FlashPQ, p: 2);
            Assert.Equal(0.5, flash.PhaseAmountsOutput.Items[0].MoleFraction, 6);
            double t = flash.Temperature;

            Run(CalculationType.FlashTQ, t: t);
            Assert.Equal(2, flash.Pressure, 5);
            Assert.Equal(0.5, flash.PhaseAmountsOutput.Items[0].MoleFraction, 6);
        }

        [Fact]
        public void EnthalpyAndEntropyFlashes_ReturnTheTemperatureOfAPtFlash()
        {
            Compose(("Methane", 0.5), ("n-Pentane", 0.5));
            // The enthalpy unit is per kilogram, so Overall weights enthalpy by mass fraction.
            // Entropy is weighted by mole fraction.
            controller.UserUnits.EnthalpyUnit = Unit.KilojoulesPerKilogram;
            Run(CalculationType.FlashPT, 2, 300);
            flash.Enthalpy = Overall("Enthalpy", true);
            flash.Entropy = Overall("Entropy", false);

            // The 250 passed as temperature is not the answer: each flash must replace it with the
            // 300 of the PT flash.
            Run(CalculationType.FlashPH, 2, 250);
            Assert.Equal(300, flash.Temperature, 4);
            Run(CalculationType.FlashPS, 2, 250);
            Assert.Equal(300, flash.Temperature, 4);
        }

        [Fact]
        public void DensityFlashes_ReturnThePressureAndTemperatureOfAPtFlash()
        {
            Compose(("Methane", 0.5), ("n-Pentane", 0.5));
            controller.UserUnits.DensityUnit = Unit.KilogramsPerCubicMetre;
            Run(CalculationType.FlashPT, 2, 300);
            // Density is the mass-weighted reciprocal mean in kg/m³, and internal energy is
            // mole-weighted.
            flash.Density = Overall("Density", true, true);
            flash.InternalEnergy = Overall("Internal energy", false);

            // TD is given pressure 5 and must replace it with 2. UD is given neither pressure nor
            // temperature and must find both from the stored density and internal energy.
            Run(CalculationType.FlashTD, 5, 300);
            Assert.Equal(2, flash.Pressure, 4);
            Run(CalculationType.FlashUD);
            Assert.Equal(2, flash.Pressure, 4);
            Assert.Equal(300, flash.Temperature, 3);
        }

        [Fact]
        public void LegacyPtFlash_SplitsTheFeedThroughTheOriginalAlgorithms()
        {
            Compose(("Methane", 0.7), ("Ethane", 0.2), ("Propane", 0.1));
            // With UseLegacyVB set, the flash still gives two phases that balance the feed. It
            // leaves the fugacity table empty but sets the column counts from the phase count: two
            // more for fugacities and one more for properties.
            controller.UserModels.UseLegacyVB = true;
            Run(CalculationType.FlashPT, 3, 220);

            var amounts = flash.PhaseAmountsOutput.Items.Select(row => row.MoleFraction).ToArray();
            Assert.Equal(2, amounts.Length);
            Assert.Equal(1, amounts.Sum(), 9);
            foreach (var row in flash.PhaseCompositionOutput.Items)
                Assert.Equal(row.Fractions[0], amounts[0] * row.Fractions[1] + amounts[1] * row.Fractions[2], 6);
            Assert.Empty(flash.FugacityOutput.Items);
            // The window builds those grids from the headers, on a first flash too.
            Assert.Equal(amounts.Length + 2, flash.FugacityOutput.ColumnCount);
            Assert.Equal(amounts.Length + 1, flash.PhasePropertiesOutput.ColumnCount);
        }

        [Fact]
        public void InvalidInputs_AreRefusedWithAMessage()
        {
            // Before Compose, setting pressure and temperature leaves IsValid false and posts
            // exactly one InvalidPhysicalQuantity message.
            flash.Pressure = 2;
            flash.Temperature = 300;
            Assert.False(flash.IsValid);
            Assert.IsType<InvalidPhysicalQuantity>(Assert.Single(controller.Messages));

            Compose(("Methane", 0.5), ("n-Pentane", 0.5));
            // Messages are cleared so that the single message after the negative pressure comes
            // from this check, and its body must mention pressure.
            controller.Messages.Clear();
            flash.Pressure = -1;
            Assert.False(flash.IsValid);
            Assert.Contains("pressure", Assert.Single(controller.Messages).Body);
        }
    }
}
