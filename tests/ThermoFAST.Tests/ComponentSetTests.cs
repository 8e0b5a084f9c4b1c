/*
 * Tests component sets against a throwaway user data folder. The tests cover the built-in set
 * chosen at start and its available list, custom sets saved to JSON and loaded into a fresh
 * calculator, and pseudocomponent sets saved as text. They also cover the edit flow, where a
 * CustomComponentSetChanges object rewrites the selection, the user mixture and saved mixture
 * files. The constructor points the process-wide user data directory at a new temporary folder,
 * and Dispose deletes it, so each test starts with no saved sets.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ThermoFAST.Bip;
using ThermoFAST.Message;
using ThermoFAST.PureFluid;
using Xunit;

namespace ThermoFAST.Tests
{
    /// <summary>
    /// Tests that read and write the user data folder, which is one per process.
    /// </summary>
    [CollectionDefinition("UserData", DisableParallelization = true)]
    public class UserDataCollection
    {
    }

    /// <summary>
    /// Joins the serial collection because the constructor changes a folder setting that the whole
    /// process shares.
    /// </summary>
    [Collection("UserData")]
    public class ComponentSetTests : IDisposable
    {
        /// <summary>
        /// The GUID in N format is 32 hex digits, which gives each test instance a folder that no
        /// other test uses.
        /// </summary>
        private readonly string directory = Path.Combine(Path.GetTempPath(), "ThermoFAST.Tests." + Guid.NewGuid().ToString("N"));

        public ComponentSetTests()
        {
            // xUnit builds a new instance for each test, so every test gets its own empty folder
            // before it runs.
            TFCalculator.ConfigureUserDataDirectory(directory);
        }

        public void Dispose()
        {
            if (Directory.Exists(directory))
                Directory.Delete(directory, true);
        }

        [Fact]
        public void BuiltinSetIsSelectedAtStartAndListsTheBuiltinComponents()
        {
            var calculator = new TFCalculator(TFCalculator.HostApplication.Desktop);

            // FromName gives the built-in set under the name the engine reports, and the
            // calculator starts with that same object selected; an unknown name returns null
            // rather than throwing.
            var set = calculator.ComponentSets.FromName(Dll.ComponentSet.AllPureComponents.Name);
            Assert.IsType<BuiltinComponentSet>(set);
            Assert.Same(set, calculator.ComponentSet);
            var methane = set.FromName("Methane");
            Assert.Equal(190.564, methane.CriticalTemperature, 3);
            Assert.Equal("All Pure Components", methane.ComponentSetName);
            Assert.Contains(methane, calculator.AvailableComponents.Items);
            Assert.Equal(set.Items.Count, calculator.AvailableComponents.Items.Count);
            Assert.Null(calculator.ComponentSets.FromName("No Such Set"));

            // A selected component leaves the available list when it is rebuilt.
            calculator.SelectedComponents.Items.Add(methane);
            // The refresh rebuilds the available list without the selected methane, which now
            // counts as one engine component in the selection.
            calculator.RefreshAvailableComponents();
            Assert.DoesNotContain(methane, calculator.AvailableComponents.Items);
            Assert.Equal(1, calculator.SelectedComponents.DllComponentCount);
        }

        [Fact]
        public void CustomSetIsSavedAndLoadedBackEqual()
        {
            var calculator = new TFCalculator(TFCalculator.HostApplication.Desktop);
            var name = calculator.ComponentSets.GetUniqueName("User Component Set");
            var set = new CustomComponentSet(calculator, name);
            // Several arguments are NaN; the round trip below compares the property arrays element
            // by element, so those NaNs must load back as NaN too.
            var oil = new CustomComponent(set, "Oil", 250, 700, 1.5, 0.8, 300, 1e-6, 40000, double.NaN, 0.01,
                280, 5000, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN,
                new[] { 2.5, 0.1, 0, 0, 0, 0, 0 });
            // Sets an optional property after construction, so the saved file must carry optional
            // values as well as the constructor's.
            oil.SetOptionalProperty(9, 600);
            oil.CasRegistryNumber = "0-00-0";
            var wax = new CustomComponent(set, "Wax", 400, 800, 1.0, 1.1, 340, 1e-8, 60000, 10, 0.02,
                double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN,
                new[] { 2.5, 0, 0, 0, 0, 0, 0 });
            set.Add(oil);
            set.Add(wax);
            // The two tables get different parameters, 0.05 and 0.07, so the reload can tell
            // whether each came back into the right table.
            set.CubicBipVle.Add(oil, wax, new BipCoefficients(0.05, 0, 0, 0));
            set.CubicBipSfe.Add(oil, wax, new BipCoefficients(0.07, 0, 0, 0));
            calculator.ComponentSets.Add(set);
            set.Save(Path.Combine(TFCalculator.CustomComponentSetsDirectory, set.Name + ".json"));
            // Set names match regardless of case: the upper-case form finds the same object.
            Assert.Same(set, calculator.ComponentSets.FromName(name.ToUpperInvariant()));
            // Now that the name is taken, GetUniqueName answers with the name plus " (2)".
            Assert.Equal(name + " (2)", calculator.ComponentSets.GetUniqueName(name));

            // A file that is no component set is left out with a message.
            File.WriteAllText(Path.Combine(TFCalculator.CustomComponentSetsDirectory, "Broken.json"), "{ not json");
            var reloaded = new TFCalculator(TFCalculator.HostApplication.Desktop);
            // A second calculator loads what the folder holds: the broken file yields exactly one
            // read error message and no set, while the saved set loads beside it.
            reloaded.ComponentSets.LoadCustomComponentSets();
            Assert.IsType<DataFileReadError>(Assert.Single(reloaded.Messages));
            Assert.Null(reloaded.ComponentSets.FromName("Broken"));

            var loaded = Assert.IsType<CustomComponentSet>(reloaded.ComponentSets.FromName(name));
            Assert.Equal(new[] { "Oil", "Wax" }, loaded.Items.Select(item => item.Name));
            // Zip pairs the components by position, so this relies on the load keeping the saved
            // order, which the names check above confirms.
            foreach (var (original, copy) in set.Items.Zip(loaded.Items, (a, b) => (a, b)))
            {
                Assert.Equal(original.DllPropertyArray(), copy.DllPropertyArray());
                Assert.Equal(original.PolynomialHeatCapacityCoefficients, copy.PolynomialHeatCapacityCoefficients);
                Assert.Equal(CustomComponent.OptionalPropertyIndices.Select(original.GetOptionalProperty),
                    CustomComponent.OptionalPropertyIndices.Select(copy.GetOptionalProperty));
                Assert.Equal(original.CasRegistryNumber, copy.CasRegistryNumber);
                Assert.Same(loaded, copy.ComponentSet);
            }
            // Component lookup by name ignores case, so "oil" finds Oil.
            var loadedOil = loaded.FromName("oil");
            var loadedWax = loaded.FromName("Wax");
            // The VLE parameter is read with the pair reversed, wax then oil, and still gives
            // 0.05, so a lookup does not depend on the order of the pair.
            Assert.Equal(0.05, loaded.CubicBipVle.Get(loadedWax, loadedOil).K1);
            Assert.Equal(0.07, loaded.CubicBipSfe.Get(loadedOil, loadedWax).K1);
        }

        [Fact]
        public void EditedCustomSetReplacesItsComponentsInTheSelectionAndSavedMixtures()
        {
            var calculator = new TFCalculator(TFCalculator.HostApplication.Desktop);
            var set = new CustomComponentSet(calculator, "Case");
            var a = new CustomComponent(set, "A", 100, 500, 3, 0.3, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN,
                double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, new double[0]);
            var b = new CustomComponent(set, "B", 200, 600, 2, 0.5, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN,
                double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, new double[0]);
            set.Add(a);
            set.Add(b);
            calculator.ComponentSets.Add(set);
            // Makes the two-component set current and selects both, so the edit has a selection to
            // rewrite.
            calculator.ComponentSet = set;
            calculator.SelectedComponents.Items.Add(a);
            calculator.SelectedComponents.Items.Add(b);
            Directory.CreateDirectory(TFCalculator.CustomFluidsDirectory);
            var mixture = Path.Combine(TFCalculator.CustomFluidsDirectory, "Feed.json");
            // The file names the set once as "case" and once as "Case"; both entries are
            // rewritten, so set names are matched without regard to case, while the Water entry
            // from another set must come through untouched.
            File.WriteAllText(mixture, "{\"components\":[{\"name\":\"A\",\"componentSet\":\"case\"},{\"name\":\"B\",\"componentSet\":\"Case\"},{\"name\":\"Water\",\"componentSet\":\"All Pure Components\"}]}");

            // The window's save: A is renamed A2, B is removed, the set is renamed and rebuilt.
            var changes = new CustomComponentSetChanges(set, "Case 2", new Dictionary<Component, string> { [a] = "A2", [b] = null });
            // Follows the window's order: rename the set, empty it, add the rebuilt components,
            // then apply the old-to-new map, where null marks a removed component.
            calculator.ComponentSets.Rename(set, "Case 2");
            set.Clear();
            var a2 = new CustomComponent(set, "A2", 100, 500, 3, 0.3, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN,
                double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, new double[0]);
            set.Add(a2);
            // Apply is handed the map to the new objects, a to a2 and b to null; the changes
            // object itself only had the new names.
            changes.Apply(calculator, new Dictionary<Component, Component> { [a] = a2, [b] = null });

            Assert.Equal(new Component[] { a2 }, calculator.SelectedComponents.Items);
            // With a2 selected and nothing else in the set, the rebuilt available list is empty.
            Assert.Empty(calculator.AvailableComponents.Items);
            Assert.Same(set, calculator.ComponentSets.FromName("Case 2"));
            // The saved mixture now reads A2 in "Case 2", B is gone and Water is unchanged, in the
            // same order.
            Assert.Equal("{\"components\":[{\"name\":\"A2\",\"componentSet\":\"Case 2\"},{\"name\":\"Water\",\"componentSet\":\"All Pure Components\"}]}", File.ReadAllText(mixture));
        }

        [Fact]
        public void EditedCustomComponentInTheUserMixtureKeepsItsAmountAndReachesTheFeed()
        {
            var calculator = new TFCalculator(TFCalculator.HostApplication.Desktop);
            var set = new CustomComponentSet(calculator, "Case");
            // Only the second numeric argument varies, 700 then 710, and the engine later reports
            // it as property 1 of feed component 1.
            CustomComponent Oil(double tc) => new CustomComponent(set, "Oil", 250, tc, 1.5, 0.8, double.NaN, double.NaN, double.NaN, double.NaN,
                double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, double.NaN, new double[0]);
            var oil = Oil(700);
            set.Add(oil);
            calculator.ComponentSets.Add(set);
            calculator.SelectedComponents.Items.Add(oil);
            calculator.UpdateUserMixtureFromSelectedComponents();
            // The weight is set after the mixture is built from the selection, so the later
            // rebuild must carry it over to the edited component.
            calculator.UserMixture.Items[0].Weight = 1;

            // The window's save of Tc 710 K: the set is rebuilt in place and the changes applied.
            var changes = new CustomComponentSetChanges(set, "Case", new Dictionary<Component, string> { [oil] = "Oil" });
            set.Clear();
            var edited = Oil(710);
            set.Add(edited);
            changes.Apply(calculator, new Dictionary<Component, Component> { [oil] = edited });
            calculator.UpdateUserMixtureFromSelectedComponents();

            Assert.Same(edited, calculator.UserMixture.Items.Single().FluidComponent);
            Assert.Equal(1, calculator.UserMixture.Items[0].Weight);
            // Pushing the mixture to the engine succeeds, and the engine's first property of the
            // first component reads 710, the edited value rather than 700.
            Assert.True(calculator.TrySetDllUserFeed());
            Assert.Equal(710, Dll.Wrapper.GetComponentProperty(1, 1));
        }

        [Fact]
        public void PseudocomponentSetIsSavedAndReloaded()
        {
            var set = new PseudocomponentSet("Crude");
            set.Add(new Pseudocomponent(set, "C7", PseudocomponentType.Normal, 0.6, 100.2, 0.688, 7, 540, 2.74, 0.35,
                234, 371.6, double.NaN, double.NaN, double.NaN, double.NaN, SolidFormationType.Won.Name, 0.5, 0.2, 0.2, 0.1));
            // The type is given as lower-case "solid" and loads back as the shared
            // PseudocomponentType.Solid object, so FromName ignores case.
            set.Add(new Pseudocomponent(set, "C20+", PseudocomponentType.FromName("solid"), 0.4, 300, 0.86, 21.3, 790, 1.3, 0.9,
                230, 620, 310, 50000, double.NaN, 0.03, SolidFormationType.Won.Name, 0.6, 0.2, 0.1, 0.1));
            set.Save(Path.Combine(TFCalculator.PseudocomponentSetsDirectory, set.Name + ".txt"));
            // A text file with a header and one short line does not load as a set; it must give
            // one read error and no set named Broken.
            File.WriteAllText(Path.Combine(TFCalculator.PseudocomponentSetsDirectory, "Broken.txt"), "header\nC8\tGaseous\n");

            var calculator = new TFCalculator(TFCalculator.HostApplication.Desktop);
            calculator.ComponentSets.LoadPseudocomponentSets();

            Assert.IsType<DataFileReadError>(Assert.Single(calculator.Messages));
            Assert.Null(calculator.ComponentSets.FromName("Broken"));
            var loaded = Assert.IsType<PseudocomponentSet>(calculator.ComponentSets.FromName("Crude"));
            var heavy = Assert.IsType<Pseudocomponent>(loaded.FromName("C20+"));
            Assert.Same(PseudocomponentType.Solid, heavy.Type);
            Assert.Equal((0.4, 300.0, 0.86, 21.3, 790.0, 310.0, 50000.0, 0.03, 0.6),
                (heavy.MoleFraction, heavy.MolarMass, heavy.SpecificGravity, heavy.SingleCarbonNumber, heavy.CriticalTemperature,
                 heavy.MeltingPoint, heavy.EnthalpyOfFusion, heavy.DeltaVOfFusion, heavy.ParaffinMoleFraction));
            Assert.True(double.IsNaN(heavy.DeltaCpOfFusion));
            Assert.Equal("Won (1986)", heavy.SolidFormationName);
            Assert.Equal(new[] { "C7", "C20+" }, loaded.Items.Select(item => item.Name));

            // The engine's values: the feed fraction first, and an ideal-gas Cp near that of
            // n-heptane (166 J/(mol K) at 298 K) for a fraction with n-heptane's constants.
            var values = loaded.Items[0].DllPropertyArray(0.25);
            // DllPropertyArray takes the feed fraction as its argument and returns 21 values: the
            // fraction first, then molar mass, specific gravity and carbon number as they were
            // passed in.
            Assert.Equal(21, values.Length);
            Assert.Equal((0.25, 100.2, 0.688, 7.0), (values[0], values[1], values[2], values[3]));
            // Values 17, 18 and 19 are used as a + bT + cT² and evaluated at 298.15 K.
            Assert.InRange(values[17] + values[18] * 298.15 + values[19] * 298.15 * 298.15, 161, 171);

            // Reloading after the file is deleted drops the set.
            File.Delete(Path.Combine(TFCalculator.PseudocomponentSetsDirectory, "Crude.txt"));
            // Loading again replaces the earlier pseudocomponent sets instead of adding to them,
            // so Crude disappears once its file is gone.
            calculator.ComponentSets.LoadPseudocomponentSets();
            Assert.Null(calculator.ComponentSets.FromName("Crude"));
        }
    }
}
