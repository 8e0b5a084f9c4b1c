using System;
using System.Linq;
using ThermoFAST.Diffusion;
using ThermoFAST.Message;
using ThermoFAST.Physical;
using Xunit;

namespace ThermoFAST.Tests
{
    /// <summary>
    /// The diffusion calculator as the diffusion windows drive it: pressure and temperature in the
    /// user's units, IsValid, Run and the tables; self-diffusion through the pure-component
    /// calculators the windows build.
    /// </summary>
    [Collection("UserData")]
    public class DiffusionTests : UserDataTest
    {
        private readonly Calculator diffusion;

        public DiffusionTests()
        {
            diffusion = controller.DiffusionCalculator;
        }

        private void Run(double p, double t)
        {
            diffusion.Pressure = p;
            diffusion.Temperature = t;
            Assert.True(diffusion.IsValid);
            diffusion.Run();
            Assert.True(diffusion.OutputValid, string.Join("; ", controller.Messages.Select(m => m.Body)));
        }

        /// <summary>Methane–nitrogen at 1 atm and 298 K: published D₁₂ ≈ 2.2e-5 m²/s; ideal Γ = 1, so D^Fick = Đ.</summary>
        [Fact]
        public void BinaryGasGivesFullerDiffusivityAndEqualFickCoefficient()
        {
            Compose(("Methane", 1), ("Nitrogen", 1));
            Run(0.101325, 298.15);

            var pair = Assert.Single(diffusion.MSDiffusionCoefficientTable.Items);
            Assert.Equal("Vapour", pair.PhaseName);
            Assert.InRange(pair.Dij, 1.5e-5, 3e-5);
            var thermodynamicFactor = Assert.Single(diffusion.ThermodynamicFactorTable.Items);
            Assert.Equal(1, Assert.Single(thermodynamicFactor.Values));
            var fick = Assert.Single(diffusion.FickDiffusionCoefficientTable.Items);
            Assert.Equal(pair.Dij, Assert.Single(fick.Values), 12);
            Assert.Equal(new[] { "Phase", "Component", "D(i,1)" }, diffusion.FickDiffusionCoefficientTable.ColumnNames);
        }

        /// <summary>Benzene–n-heptane is liquid at 298 K (published D ≈ 2–3e-9 m²/s) and vapour at 450 K, 0.1 MPa.</summary>
        [Fact]
        public void LiquidMixtureDiffusesFarSlowerThanGas()
        {
            Compose(("Benzene", 1), ("n-Heptane", 1));
            Run(0.1, 450);
            var gas = Assert.Single(diffusion.MSDiffusionCoefficientTable.Items);
            Assert.Equal("Vapour", gas.PhaseName);

            Run(0.1, 298.15);
            var liquid = Assert.Single(diffusion.MSDiffusionCoefficientTable.Items);
            Assert.Equal("Liquid", liquid.PhaseName);
            Assert.InRange(liquid.Dij, 5e-10, 1e-8);
            Assert.True(liquid.Dij < gas.Dij / 100);
            Assert.True(Assert.Single(diffusion.FickDiffusionCoefficientTable.Items).Values[0] < gas.Dij / 100);
        }

        /// <summary>
        /// One pure-component calculator per mixture component, in the user's diffusivity unit
        /// (cm²/s): each gives its self-diffusion coefficient, and the mixture's own calculator,
        /// run between them, still sees its own feed.
        /// </summary>
        [Fact]
        public void SelfDiffusionOfEachPureComponent()
        {
            Compose(("Methane", 1), ("Nitrogen", 1));
            controller.UserUnits.DiffusivityUnit = Unit.SquareCentimetresPerSecond;
            Run(0.101325, 298.15);
            double mixture = diffusion.MSDiffusionCoefficientTable.Items[0].Dij;

            foreach (var component in controller.UserMixture.Items)
            {
                var units = controller.UserUnits;
                var pure = PureDiffusionCalculator.Create(controller, component, diffusion.Pressure, diffusion.Temperature,
                    units.PressureUnit, units.TemperatureUnit, units.DiffusivityUnit);
                Assert.True(pure.DiffusionCalculator.IsValid);
                pure.DiffusionCalculator.Run();
                Assert.True(pure.DiffusionCalculator.OutputValid, string.Join("; ", pure.Messages.Select(m => m.Body)));
                Assert.Equal(2, pure.DiffusionCalculator.ThermodynamicFactorTable.ColumnCount);
                var row = Assert.Single(pure.DiffusionCalculator.FickDiffusionCoefficientTable.Items);
                Assert.Equal(component.Alias, row.ComponentName);
                Assert.InRange(row.Values[0], 0.15, 0.3);

                Run(0.101325, 298.15);
                Assert.Equal(mixture, diffusion.MSDiffusionCoefficientTable.Items[0].Dij, 12);
            }

            var table = new SelfDiffusionCoefficientTable(controller.UserUnits);
            var self = new FickDiffusionCoefficientRow("Vapour", "Methane", 1);
            self.Values[0] = 0.2;
            table.Items.Add(self);
            controller.UserUnits.DiffusivityUnit = Unit.SquareMetresPerSecond;
            table.UpdateUnits(controller.UserUnits);
            Assert.Equal(2e-5, table.Items[0].Values[0], 12);
        }

        /// <summary>The menu opens the windows with NaN pressure and temperature: no run, and the reason queued.</summary>
        [Fact]
        public void NaNPressureOrTemperatureIsNotValid()
        {
            Compose(("Methane", 1), ("Nitrogen", 1));
            diffusion.Pressure = double.NaN;
            diffusion.Temperature = 300;
            Assert.False(diffusion.IsValid);
            Assert.Equal("Please enter a valid pressure.", Assert.IsType<InvalidPhysicalQuantity>(Assert.Single(controller.Messages)).Body);

            controller.Messages.Clear();
            diffusion.Pressure = 1;
            diffusion.Temperature = double.NaN;
            Assert.False(diffusion.IsValid);
            Assert.Equal("Please enter a valid temperature.", Assert.IsType<InvalidPhysicalQuantity>(Assert.Single(controller.Messages)).Body);
        }
    }
}
