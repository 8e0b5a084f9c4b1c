/*
 * Exercises the ion-trio calculator of a desktop TFCalculator. WithElectrolytes adds each named
 * electrolyte to its composition and sets the molality of the one just added. A single point needs
 * RunSingle and then UpdateOutputData before the property table is read. A curve needs the minimum
 * and maximum ionic strength and the point count set before Run. Compositions that are empty,
 * unbalanced or made of electrolytes sharing no ion are checked for refusal.
 */
using System;
using System.Linq;
using ThermoFAST.IonTrio;
using Xunit;

namespace ThermoFAST.Tests
{
    public class IonTrioTests
    {
        private static Calculator WithElectrolytes(params (string Name, double Molality)[] electrolytes)
        {
            // A new TFCalculator for each call, so tests never share a composition.
            var calculator = new TFCalculator(TFCalculator.HostApplication.Desktop).IonTrioCalculator;
            foreach (var (name, molality) in electrolytes)
            {
                calculator.Composition.AddElectrolyte(Electrolyte.Electrolyte.FromName(name));
                // The electrolyte just added is the last in the list, so its molality is set
                // there.
                calculator.Composition.Electrolytes.Last().Molality = molality;
            }
            return calculator;
        }

        /// <summary>
        /// Single fails unless the table holds exactly one row for the id, so a missing property
        /// fails the test instead of giving a default.
        /// </summary>
        private static double Value(Calculator calculator, PropertyId id) =>
            calculator.IonTrioPropertyTable.Items.Single(row => row.PropertyId == id).Value;

        [Fact]
        public void SodiumChlorideAtOneMolalHasIonicStrengthOneAndActivitiesBelowOne()
        {
            var calculator = WithElectrolytes(("Sodium Chloride", 1));
            calculator.RunSingle();
            calculator.UpdateOutputData();

            Assert.True(calculator.OutputValid);
            // For a 1:1 salt at 1 mol/kg, I = ½(1·1² + 1·1²) = 1.
            Assert.Equal(1, Value(calculator, PropertyId.IonicStrength), 12);
            Assert.InRange(Value(calculator, PropertyId.Ion1ActivityCoefficient), 0.5, 1);
            Assert.InRange(Value(calculator, PropertyId.Ion2ActivityCoefficient), 0.5, 1);
            Assert.InRange(Value(calculator, PropertyId.Electrolyte1MeanActivity), 0.5, 1);
            Assert.InRange(Value(calculator, PropertyId.WaterActivity), 0.9, 1);
            // With one electrolyte there are only two ions, so the table has no third-ion molality
            // row.
            Assert.DoesNotContain(calculator.IonTrioPropertyTable.Items, row => row.PropertyId == PropertyId.Ion3Molality);
            Assert.Equal("γ±(NaCl)", calculator.IonTrioPropertyTable.Items.Single(row => row.PropertyId == PropertyId.Electrolyte1MeanActivity).Symbol);
        }

        [Fact]
        public void TwoElectrolytesSharingChlorideGiveTheThreeMolalitiesInTrioOrder()
        {
            var calculator = WithElectrolytes(("Sodium Chloride", 0.1), ("Calcium Chloride", 0.05));
            Assert.True(calculator.CalculationType.IsTernary);
            calculator.RunSingle();
            calculator.UpdateOutputData();

            // Trio order takes the first electrolyte's cation and anion, then the new ion. The
            // shared chloride gets 0.1 + 2·0.05 = 0.2.
            Assert.Equal(new[] { "Na+1", "Cl-1", "Ca+2" }, new[] { calculator.Ion1Symbol, calculator.Ion2Symbol, calculator.Ion3Symbol });
            Assert.Equal(0.1, Value(calculator, PropertyId.Ion1Molality), 12);
            Assert.Equal(0.2, Value(calculator, PropertyId.Ion2Molality), 12);
            Assert.Equal(0.05, Value(calculator, PropertyId.Ion3Molality), 12);
            // I = ½(0.1·1² + 0.2·1² + 0.05·2²) = ½·0.5 = 0.25.
            Assert.Equal(0.25, Value(calculator, PropertyId.IonicStrength), 12);
            // The doubly charged ion is the less active one.
            Assert.True(Value(calculator, PropertyId.Ion3ActivityCoefficient) < Value(calculator, PropertyId.Ion1ActivityCoefficient));
        }

        [Fact]
        public void CurveOverAnIonicStrengthRangeHasTheRequestedPoints()
        {
            var calculator = WithElectrolytes(("Magnesium Sulfate", 0.2));
            calculator.MinIonicStrength = 0.1;
            calculator.MaxIonicStrength = 2;
            // Seven points from 0.1 to 2 must include both ends.
            calculator.Points = 7;
            calculator.Run();
            calculator.UpdateOutputData();

            var points = calculator.IonTrioCurveDataTable.Items;
            Assert.Equal(7, points.Count);
            Assert.Equal(0.1, points[0].IonicStrength, 12);
            Assert.Equal(2, points[6].IonicStrength, 12);
            // Proportions stay: I = 4 m for a 2:2 salt.
            Assert.All(points, point => Assert.Equal(point.IonicStrength / 4, point.Molality1, 12));
            // The printed table splits into eight lines, one more than the seven points.
            Assert.Equal(8, calculator.IonTrioCurveDataTable.ToString().Split(Environment.NewLine).Length);
        }

        [Fact]
        public void IncompleteCompositionsAndTooFewPointsAreRefused()
        {
            var calculator = WithElectrolytes();
            // An empty composition makes RunSingle throw InvalidOperationException rather than
            // post a message.
            Assert.Throws<InvalidOperationException>(calculator.RunSingle);

            // Electrolytes that share no ion make no trio; ions must balance their charges.
            calculator.Composition.AddElectrolyte(Electrolyte.Electrolyte.FromName("Sodium Chloride"));
            // The second electrolyte is not added and no exception is thrown, so the list stays at
            // one item.
            calculator.Composition.AddElectrolyte(Electrolyte.Electrolyte.FromName("Potassium Nitrate"));
            Assert.Single(calculator.Composition.Electrolytes);
            // ToggleSelectionMode switches the composition to choosing single ions.
            calculator.Composition.ToggleSelectionMode();
            foreach (var symbol in new[] { "Na+1", "Cl-1", "Ca+2" })
                calculator.Composition.AddIon(Ion.Ion.Items.Single(ion => ion.Symbol == symbol));
            Assert.False(calculator.Composition.IsComplete);
            // Setting only chloride's molality, to 3, is enough to make the composition complete.
            // Chloride stays the second ion of the trio.
            calculator.Composition.Ions.Single(row => row.Ion.Symbol == "Cl-1").Molality = 3;
            Assert.True(calculator.Composition.IsComplete);
            Assert.Equal("Cl-1", calculator.Ion2Symbol);

            // A curve of one point makes Run throw.
            calculator.Points = 1;
            Assert.Throws<InvalidOperationException>(calculator.Run);
        }
    }
}
