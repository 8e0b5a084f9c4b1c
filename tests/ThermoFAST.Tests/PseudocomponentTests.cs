/*
 * Exercises the pseudocomponent calculator the way its windows drive it: rows are entered,
 * validated and estimated, extended by batches, by a plus-fraction split or by lumping, and
 * converted from PINA rows into defined components. The helpers copy the editors' call orders so
 * that each test checks the calculator's arrays and messages, not the UI. The second class saves a
 * set to a per-test user-data directory and loads it back. Rows live in fixed 50-slot arrays, with
 * NumberPseudocomponents as the count of slots in use.
 */
using System;
using System.IO;
using System.Linq;
using ThermoFAST.Dll;
using ThermoFAST.Message;
using ThermoFAST.Pseudocomponents;
using ThermoFAST.PureFluid;
using Xunit;

namespace ThermoFAST.Tests
{
    public class PseudocomponentTests
    {
        /// <summary>Calculate as the editor runs it, on 50-slot input arrays.</summary>
        private static bool Calculate(Calculator calculator, params (string Name, string Type, double X, double M, double Sg, double Cn)[] rows)
        {
            // The arrays are sized to 50 slots like the editor's grid, so every slot past
            // rows.Length stays null or zero when it is handed to the calculator.
            var names = new string[50];
            var types = new string[50];
            var solidNames = new string[50];
            var x = new double[50];
            var m = new double[50];
            var sg = new double[50];
            var cn = new double[50];
            for (int i = 0; i < rows.Length; i++)
            {
                (names[i], types[i], x[i], m[i], sg[i], cn[i]) = rows[i];
                // Every row gets the same solid-formation method, whether its type is Normal or
                // Solid.
                solidNames[i] = SolidFormationType.Won.Name;
            }
            // The order matters: inputs are retrieved, then validated, and estimation runs only
            // when IsValid passes. Invalid input returns false before DesignateEstimationType or
            // Run is called.
            calculator.RetrieveInputProperties(rows.Length, names, x, m, sg, cn, types, solidNames);
            if (!calculator.IsValid())
                return false;
            calculator.DesignateEstimationType();
            calculator.Run();
            return true;
        }

        /// <summary>Splits a plus fraction as the characterisation window does and appends its rows.</summary>
        private static double[,] CharacterisePlusFraction(Calculator calculator, int carbonNumber, double molarMass, double moleFraction, int count)
        {
            // For carbon number 7, start is 14 * 7 - 6 = 92, which is the lower bound the split
            // test checks for the first row's molar mass. For carbon number 11 it is 148.
            double alpha = 1, start = 14 * carbonNumber - 6;
            var xm = new double[3, count];
            int ier = 0;
            // dtlpsd fills xm with one column per row. Row 0 of xm holds the mole fraction within
            // the plus fraction, row 1 the molar mass and row 2 the specific gravity; a non-zero
            // ier fails the test.
            Subroutine.dtlpsd(ref alpha, ref start, ref molarMass, ref count, xm, ref ier);
            Assert.Equal(0, ier);
            for (int i = 0; i < count; i++)
            {
                // The post-increment appends each row after any rows already present and advances
                // the count as it goes.
                int k = calculator.NumberPseudocomponents++;
                // Only the last row carries "+". A split from C11 into 20 rows gives C11 to C29
                // and then C30+, the name the lumping test expects at the end.
                calculator.ComponentNames[k] = $"C{carbonNumber + i}" + (i == count - 1 ? "+" : "");
                // Fractions from the split are scaled by the plus fraction's own mole fraction, so
                // the appended rows sum to moleFraction and not to 1.
                calculator.MoleFraction[k] = xm[0, i] * moleFraction;
                calculator.MolarMass[k] = xm[1, i];
                calculator.SpecificGravity[k] = xm[2, i];
                calculator.ComponentType[k] = PseudocomponentType.Normal.Name;
            }
            return xm;
        }

        /// <summary>
        /// The first three rows are Normal and the fourth is Solid, so only index 3 should get
        /// fusion properties.
        /// </summary>
        private static readonly (string, string, double, double, double, double)[] C7ToC10 =
        {
            ("C7", "Normal", 0.04, 96, 0.727, 7), ("C8", "Normal", 0.03, 107, 0.749, 8),
            ("C9", "Normal", 0.02, 121, 0.768, 9), ("C10", "Solid", 0.01, 134, 0.782, 10)
        };

        [Fact]
        public void PropertiesEstimatedFromMolarMassAndSpecificGravityRiseWithCarbonNumber()
        {
            var calculator = new TFCalculator(null, null).PseudocomponentsCalculator;

            Assert.True(Calculate(calculator, C7ToC10));

            Assert.True(calculator.OutputValid);
            Assert.InRange(calculator.CriticalTemperature[0], 520, 560);
            Assert.InRange(calculator.BoilingPoint[0], 355, 375);
            Assert.InRange(calculator.CriticalPressure[0], 2.9, 3.4);
            // Each row is compared with the one before, so all three pairs from C7 to C10 must
            // rise. Critical pressure is the one property that must fall.
            for (int i = 1; i < 4; i++)
            {
                Assert.True(calculator.CriticalTemperature[i] > calculator.CriticalTemperature[i - 1]);
                Assert.True(calculator.BoilingPoint[i] > calculator.BoilingPoint[i - 1]);
                Assert.True(calculator.AcentricFactor[i] > calculator.AcentricFactor[i - 1]);
                Assert.True(calculator.CriticalPressure[i] < calculator.CriticalPressure[i - 1]);
            }
            // Only the solid-forming row has fusion properties (Won 1986).
            Assert.Equal(0, calculator.MeltingPoint[2]);
            Assert.InRange(calculator.MeltingPoint[3], 220, 245);
            Assert.True(calculator.EnthalpyOfFusion[3] > 0);
        }

        [Fact]
        public void BatchFromC11ToC15AddsFiveRowsWithTheirProperties()
        {
            var calculator = new TFCalculator(null, null).PseudocomponentsCalculator;
            Assert.True(Calculate(calculator, C7ToC10));

            // The batch runs by carbon number from 11 to 15 in steps of 1, which gives five rows
            // appended after the four C7 to C10 rows.
            calculator.AddBatch(BatchBasis.CarbonNumber, PseudocomponentType.Normal, 11, 15, 1);

            Assert.True(calculator.BatchAdded);
            Assert.Equal(9, calculator.NumberPseudocomponents);
            Assert.Equal(new[] { "C11", "C12", "C13", "C14", "C15" }, calculator.ComponentNames.Skip(4).Take(5));
            Assert.Equal(new double[] { 11, 12, 13, 14, 15 }, calculator.CarbonNumber.Skip(4).Take(5));
            // Index 4 is compared with index 3 (C10), so the batch must also continue the trend
            // across the join with the rows already entered.
            Assert.All(Enumerable.Range(4, 5), i => Assert.True(calculator.CriticalTemperature[i] > calculator.CriticalTemperature[i - 1]));
        }

        [Fact]
        public void PlusFractionSplitByDtlpsdConservesMoleFractionAndMolarMass()
        {
            var calculator = new TFCalculator(null, null).PseudocomponentsCalculator;

            var xm = CharacterisePlusFraction(calculator, 7, 200, 0.3, 20);

            Assert.Equal(20, calculator.NumberPseudocomponents);
            // Summing the whole array counts the unused slots too, so this checks that the 20
            // scaled rows total 0.3.
            Assert.Equal(0.3, calculator.MoleFraction.Sum(), 12);
            // The mole-weighted mean of the unscaled split must give back the 200 passed in, which
            // means molar mass is conserved.
            Assert.Equal(200, Enumerable.Range(0, 20).Sum(i => xm[0, i] * xm[1, i]), 9);
            Assert.InRange(xm[1, 0], 92, 106);
            Assert.True(xm[2, 19] > xm[2, 0]);
        }

        [Fact]
        public void LumpingKeepsTheLighterRowsAndReducesTheCount()
        {
            var calculator = new TFCalculator(null, null).PseudocomponentsCalculator;
            Assert.True(Calculate(calculator, C7ToC10));
            // This appends 20 split rows after the four calculated rows, 24 rows in all, named
            // from C11 to C30+.
            CharacterisePlusFraction(calculator, 11, 250, 0.2, 20);
            double moles = calculator.MoleFraction.Sum();
            // Moles and mass are taken before lumping so that the lumped rows can be checked
            // against them.
            double mass = Enumerable.Range(0, 24).Sum(i => calculator.MoleFraction[i] * calculator.MolarMass[i]);

            // The first argument is the highest carbon number present, rounded, and the second
            // asks for 5 groups. The 20 split rows become 5 rows, and 4 + 5 = 9 rows in all.
            calculator.RunLump((int)Math.Round(calculator.CarbonNumber.Max()), 5, SolidFormationType.Won.Name);

            Assert.True(calculator.LumpOutputValid);
            Assert.Equal(9, calculator.NumberPseudocomponents);
            Assert.Equal(new[] { "C7", "C8", "C9", "C10" }, calculator.ComponentNames.Take(4));
            Assert.StartsWith("C11-", calculator.ComponentNames[4]);
            Assert.EndsWith("-C30+", calculator.ComponentNames[8]);
            // Lumping must conserve total moles to 12 decimals and mole-weighted mass to 9
            // decimals.
            Assert.Equal(moles, calculator.MoleFraction.Sum(), 12);
            Assert.Equal(mass, Enumerable.Range(0, 9).Sum(i => calculator.MoleFraction[i] * calculator.MolarMass[i]), 9);
            // Only the lumped rows, indices 5 to 8, are checked for rising critical temperature.
            Assert.All(Enumerable.Range(5, 4), i => Assert.True(calculator.CriticalTemperature[i] > calculator.CriticalTemperature[i - 1]));
        }

        /// <summary>Converts one PINA row to defined components as the PINA window's Calculate does.</summary>
        private static void ConvertPinaRow(TFCalculator controller, int carbonNumber, double moleFraction, params double[] fractions)
        {
            var names = new string[4];
            if (carbonNumber == 6)
            {
                double total = fractions[0] + fractions[1] + fractions[2];
                for (int k = 0; k < 3; k++) fractions[k] /= total;
            }
            for (int k = 0; k < 4; k++)
            {
                // The id joins the carbon number with the k-th letter of "PINA", for example
                // "C6P". An id with no defined component has its fraction zeroed and its name left
                // null.
                var defined = DefinedComponent.FromId($"C{carbonNumber}{"PINA"[k]}");
                if (defined == null) fractions[k] = 0;
                else names[k] = defined.ToString();
            }
            // Renormalising over the defined components only spreads the dropped shares over the
            // rest. In the C6 example 0.625 and 0.2 sum to 0.825, giving about 0.758 and 0.242 of
            // the row's 0.3.
            double sum = fractions.Sum();
            for (int k = 0; k < 4; k++)
            {
                fractions[k] /= sum;
                // A component already in the mixture is not added again, and a zero share adds
                // nothing.
                if (controller.UserMixture.ContainsComponent(names[k]) || fractions[k] <= 0) continue;
                var component = controller.ComponentSets.FromName(ComponentSet.AllPureComponents.Name).FromName(names[k]);
                // The component is looked up in the set of all pure components, added with its
                // share of the row's mole fraction, and marked as able to freeze.
                controller.UserMixture.AddComponent(component, fractions[k] * moleFraction, true);
            }
        }

        [Fact]
        public void PinaRowConvertsToDefinedComponentsWhoseFractionsSumToTheRows()
        {
            var controller = new TFCalculator(null, null);
            // A C6 row of mole fraction 0.3: P, I and N are renormalised, and only n-hexane (P) and
            // benzene (A) are defined at C6, as the PINA window converts it.
            ConvertPinaRow(controller, 6, 0.3, 0.5, 0.2, 0.1, 0.2);
            // Components are added one at a time and CompleteAdding closes the batch of additions
            // before the mixture is read.
            controller.UserMixture.CompleteAdding();

            Assert.Equal(new[] { "n-Hexane", "Benzene" }, controller.UserMixture.Items.Select(c => c.FluidComponent.Name));
            // The two shares from the C6 row, about 0.227 and 0.073, add back to the row's 0.3.
            Assert.Equal(0.3, controller.UserMixture.TotalWeight, 12);
        }

        [Fact]
        public void PinaRowsOfEveryCarbonNumberFromC7ToC40ConvertToTheirNormalParaffins()
        {
            var controller = new TFCalculator(null, null);
            for (int n = 7; n <= 40; n++)
                ConvertPinaRow(controller, n, 0.02, 0.6, 0.2, 0.1, 0.1);
            controller.UserMixture.CompleteAdding();

            // There are 34 carbon numbers from 7 to 40. One component per row and a total of 34 ×
            // 0.02 = 0.68 mean every row kept its full mole fraction.
            Assert.Equal(34, controller.UserMixture.Items.Count);
            Assert.Equal("n-Tetracontane", controller.UserMixture.Items.Last().FluidComponent.Name);
            Assert.Equal(34 * 0.02, controller.UserMixture.TotalWeight, 12);
        }

        [Fact]
        public void BadInputIsRefusedWithItsMessage()
        {
            var controller = new TFCalculator(null, null);
            var calculator = controller.PseudocomponentsCalculator;

            // An empty name is refused with a PseudocomponentNameRequired message, and Dequeue
            // removes it so that the next check starts from an empty queue.
            Assert.False(Calculate(calculator, ("", "Normal", 0.1, 100, 0, 0)));
            Assert.IsType<PseudocomponentNameRequired>(controller.Messages.Dequeue());
            // A zero molar mass is refused too, but no message is queued for it.
            Assert.False(Calculate(calculator, ("C7", "Normal", 0.1, 0, 0.7, 0)));
            Assert.Empty(controller.Messages);

            // TryCreateValues reports a reversed range through its error string. The same string
            // must reach the message queued by AddBatch below.
            Assert.False(BatchBasis.TryCreateValues(15, 11, 1, 0, out _, out string error));
            Assert.Equal("The minimum must not exceed the maximum.", error);
            // Clear empties the set first, so a refused batch must leave the count at zero.
            calculator.Clear();
            calculator.AddBatch(BatchBasis.CarbonNumber, PseudocomponentType.Normal, 15, 11, 1);
            Assert.False(calculator.BatchAdded);
            Assert.Equal(0, calculator.NumberPseudocomponents);
            Assert.Equal(error, Assert.IsType<PseudocomponentBatchInputError>(controller.Messages.Dequeue()).Body);

            // A batch may not repeat a name already in the set, nor outgrow the 50 slots.
            calculator.AddBatch(BatchBasis.CarbonNumber, PseudocomponentType.Normal, 7, 10, 1);
            // The first batch adds C7 to C10, so the second one, which starts at C10, repeats a
            // name and is refused as a whole with a message that names C10.
            calculator.AddBatch(BatchBasis.CarbonNumber, PseudocomponentType.Normal, 10, 12, 1);
            Assert.False(calculator.BatchAdded);
            Assert.Contains("C10", controller.Messages.Dequeue().Body);
            // With 4 as the last argument, 11 to 56 gives 46 values and 4 + 46 = 50 slots. Going
            // up to 57 would need 47 values and overflow the slots.
            Assert.False(BatchBasis.TryCreateValues(11, 57, 1, 4, out _, out _));
            Assert.True(BatchBasis.TryCreateValues(11, 56, 1, 4, out var values, out error));
            Assert.Equal(46, values.Length);
            Assert.Null(error);
        }
    }

    /// <summary>
    /// Tests in the same xUnit collection do not run in parallel. This keeps the user-data
    /// directory configured here from being changed by another test while this one runs.
    /// </summary>
    [Collection("UserData")]
    public class PseudocomponentSetTests : IDisposable
    {
        /// <summary>
        /// Each instance gets its own directory under the temp path, named with the Guid's 32 hex
        /// digits.
        /// </summary>
        private readonly string directory = Path.Combine(Path.GetTempPath(), "ThermoFAST.Tests." + Guid.NewGuid().ToString("N"));

        public PseudocomponentSetTests()
        {
            // The user-data location is set before any calculator is created in the test.
            TFCalculator.ConfigureUserDataDirectory(directory);
        }

        public void Dispose()
        {
            // The directory is deleted with everything saved in it, but only if the test created
            // it.
            if (Directory.Exists(directory))
                Directory.Delete(directory, true);
        }

        [Fact]
        public void SetSavedAndLoadedBackIsEqualAndJoinsTheComponentSets()
        {
            var controller = new TFCalculator(null, null);
            var calculator = controller.PseudocomponentsCalculator;
            // A molar-mass batch from 100 to 300 in steps of 50 gives five Solid rows, named M100
            // to M300.
            calculator.AddBatch(BatchBasis.MolarMass, PseudocomponentType.Solid, 100, 300, 50);
            // Non-default mole and paraffin fractions in row 0 make sure these values are written
            // and read back, not just re-estimated.
            calculator.MoleFraction[0] = 0.1;
            calculator.ParaffinMoleFraction[0] = 0.4;
            var saved = Snapshot(calculator);

            var path = Path.Combine(TFCalculator.PseudocomponentSetsDirectory, "Wax.txt");
            calculator.GetPseudocomponentSet().Save(path);
            // Clear comes before Load, so the snapshot can only match if every value comes from
            // the file.
            calculator.Clear();
            calculator.Load(path);

            Assert.Equal(5, calculator.NumberPseudocomponents);
            Assert.Equal(saved, Snapshot(calculator));
            // The file name without its extension, here "Wax", becomes the name of the loaded
            // component set.
            controller.ComponentSets.LoadPseudocomponentSets();
            var component = (Pseudocomponent)controller.ComponentSets.FromName("Wax").FromName("M100");
            Assert.Equal(calculator.CriticalTemperature[0], component.CriticalTemperature);
        }

        private static string Snapshot(Calculator calculator)
        {
            var arrays = new[]
            {
                calculator.MoleFraction, calculator.MolarMass, calculator.SpecificGravity, calculator.CarbonNumber,
                calculator.CriticalTemperature, calculator.CriticalPressure, calculator.AcentricFactor,
                calculator.CriticalDensity, calculator.BoilingPoint, calculator.MeltingPoint, calculator.EnthalpyOfFusion,
                calculator.CpOfFusion, calculator.VolumeOfFusion, calculator.ParaffinMoleFraction,
                calculator.IsoParaffinMoleFraction, calculator.NaphtheneMoleFraction, calculator.AromaticMoleFraction
            };
            // Only the rows in use are taken from the numeric arrays, and the "R" format makes two
            // snapshots equal only when the doubles round-trip exactly. For the string arrays,
            // null slots are dropped instead.
            return string.Join("|", arrays.Select(a => string.Join(",", a.Take(calculator.NumberPseudocomponents).Select(v => v.ToString("R")))))
                + string.Join("|", calculator.ComponentNames.Concat(calculator.ComponentType).Concat(calculator.SolidFormationName)
                    .Where(s => s != null));
        }
    }
}
