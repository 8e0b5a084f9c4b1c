/*
 * Tests how the calculator keeps user data: mixtures saved, loaded, imported and exported,
 * settings, models and units carried into a new calculator, BIP overrides tied to their mixture,
 * deleting user data, importing case folders, and handing the feed to the DLL. The constructor
 * points the calculator's static user data folder at a fresh temporary folder, and Dispose deletes
 * that folder. Start builds a calculator the way the main window does. Many tests save with one
 * calculator and then call Start again, so the second calculator reads back only what the first
 * one wrote to disk. Compose and Composition set and read the mixture the way the Fluid and
 * Composition tabs do.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ThermoFAST.ComponentAttributes;
using ThermoFAST.Message;
using ThermoFAST.Mixture;
using ThermoFAST.Models;
using ThermoFAST.Physical;
using ThermoFAST.PureFluid;
using Xunit;

namespace ThermoFAST.Tests
{
    /// <summary>
    /// The user data folder is static, so tests in the "UserData" collection are kept from running
    /// at the same time and cannot point the calculator at each other's folders.
    /// </summary>
    [Collection("UserData")]
    public class TFCalculatorTests : IDisposable
    {
        /// <summary>
        /// xunit makes a new instance for each test, so each test gets its own empty folder.
        /// </summary>
        private readonly string directory = Path.Combine(Path.GetTempPath(), "ThermoFAST.Tests." + Guid.NewGuid().ToString("N"));

        public TFCalculatorTests()
        {
            // This must run before any Start, because Start checks TFCalculator.UserDataDirectory
            // to decide whether to load user data or create the folder.
            TFCalculator.ConfigureUserDataDirectory(directory);
        }

        public void Dispose()
        {
            // The check keeps Dispose from throwing when the folder was never made. The recursive
            // delete also removes anything that WriteCase put there.
            if (Directory.Exists(directory))
                Directory.Delete(directory, true);
        }

        /// <summary>
        /// Builds the calculator as the main window does: the user data are loaded when the
        /// folder exists, else the folder is made.
        /// </summary>
        private static TFCalculator Start(Action updateUnits = null)
        {
            var calculator = new TFCalculator(TFCalculator.HostApplication.Desktop, updateUnits, null);
            // The first Start in a test finds no folder and creates it. A later Start in the same
            // test finds the folder and loads what the earlier calculator saved.
            if (Directory.Exists(TFCalculator.UserDataDirectory))
                calculator.LoadUserData();
            else
                Directory.CreateDirectory(TFCalculator.UserDataDirectory);
            return calculator;
        }

        /// <summary>Selects components of the current set and gives them amounts, as the Fluid and Composition tabs do.</summary>
        private static void Compose(TFCalculator calculator, params (string Name, double Weight)[] components)
        {
            // Components must be in SelectedComponents before
            // UpdateUserMixtureFromSelectedComponents builds mixture items from them. Weights can
            // only be set afterwards, once those items exist.
            foreach (var (name, _) in components)
                calculator.SelectedComponents.Items.Add(calculator.ComponentSet.FromName(name));
            // This takes the selected components out of AvailableComponents, which the first test
            // checks.
            calculator.RefreshAvailableComponents();
            calculator.UpdateUserMixtureFromSelectedComponents();
            // Single throws if a name is missing from the mixture or appears twice.
            foreach (var (name, weight) in components)
                calculator.UserMixture.Items.Single(c => c.Name == name).Weight = weight;
        }

        /// <summary>
        /// Tuples compare by value, so tests can assert the names and amounts in mixture order
        /// against a plain array.
        /// </summary>
        private static (string, double)[] Composition(TFCalculator calculator) =>
            calculator.UserMixture.Items.Select(c => (c.Name, c.Weight)).ToArray();

        [Fact]
        public void ChosenComponentsWithAmountsAreSavedAndLoadedBack()
        {
            var calculator = Start();
            Compose(calculator, ("Methane", 0.9), ("Ethane", 0.1));

            // A component that stays selected keeps its amount when the selection changes.
            var ethane = calculator.SelectedComponents.Items[1];
            // Removing Ethane and adding it back shows the rule: Methane, which stayed selected,
            // keeps 0.9, while Ethane comes back at 0.0.
            calculator.SelectedComponents.Items.Remove(ethane);
            calculator.UpdateUserMixtureFromSelectedComponents();
            calculator.SelectedComponents.Items.Add(ethane);
            calculator.UpdateUserMixtureFromSelectedComponents();
            Assert.Equal(new[] { ("Methane", 0.9), ("Ethane", 0.0) }, Composition(calculator));
            // This puts back Ethane's amount before saving, so the file holds 0.9 and 0.1.
            calculator.UserMixture.Items[1].Weight = 0.1;

            // Saving names the mixture in use and writes "Gas A.json" to CustomFluidsDirectory.
            calculator.SaveMixture("Gas A");
            Assert.Equal("Gas A", calculator.CustomMixture);
            Assert.True(File.Exists(Path.Combine(TFCalculator.CustomFluidsDirectory, "Gas A.json")));
            // Loading the default mixture empties both the mixture and the selection.
            calculator.LoadMixture(MixtureList.DefaultMixture);
            Assert.Empty(calculator.UserMixture.Items);
            Assert.Empty(calculator.SelectedComponents.Items);

            var reloaded = Start();
            Assert.Equal(new[] { MixtureList.DefaultMixture, "Gas A" }, reloaded.Mixtures.Items);
            // "gas a" finds the saved "Gas A", so mixture names match without regard to case.
            reloaded.LoadMixture("gas a");
            Assert.Equal(new[] { ("Methane", 0.9), ("Ethane", 0.1) }, Composition(reloaded));
            Assert.Equal(new[] { "Methane", "Ethane" }, reloaded.SelectedComponents.Items.Select(c => c.Name));
            Assert.DoesNotContain(reloaded.SelectedComponents.Items[0], reloaded.AvailableComponents.Items);
            // The name "Gas A" takes no numbered slot, so the next default name is still "Custom
            // Mixture 1".
            Assert.Equal("Custom Mixture 1", reloaded.Mixtures.GetDefaultName());

            // A mixture whose file is gone leaves the mixture in use as it was, with a message.
            reloaded.LoadMixture("Gas B");
            // A name with no file gives exactly one DataFileReadError. The mixture in use keeps
            // its name and both components.
            Assert.IsType<DataFileReadError>(Assert.Single(reloaded.Messages));
            Assert.Equal("Gas A", reloaded.CustomMixture);
            Assert.Equal(2, reloaded.UserMixture.Count);

            // Removing a mixture from the list also deletes its file.
            reloaded.Mixtures.Remove("Gas A");
            Assert.False(File.Exists(Path.Combine(TFCalculator.CustomFluidsDirectory, "Gas A.json")));
            Assert.Equal(new[] { MixtureList.DefaultMixture }, reloaded.Mixtures.Items);
        }

        [Fact]
        public void MixtureIsImportedFromTextAndJson()
        {
            var calculator = Start();
            var text = Path.Combine(directory, "Dry Gas.txt");
            // The file is tab-separated with a header row. The mixture takes its name from the
            // file name, without the extension.
            File.WriteAllText(text, "Alias\tComponent\tWeight\tComponent Set\tCan Form Solid\n" +
                "C1\tMethane\t0.95\tAll Pure Components\tFalse\nCO2\tCarbon Dioxide\t0.05\tAll Pure Components\tTrue\n");
            calculator.ImportMixture(text);
            Assert.Empty(calculator.Messages);
            Assert.Equal("Dry Gas", calculator.CustomMixture);
            Assert.Equal(new[] { ("Methane", 0.95), ("Carbon Dioxide", 0.05) }, Composition(calculator));
            Assert.Equal(new[] { "C1", "CO2" }, calculator.UserMixture.Items.Select(c => c.Alias));
            // An imported mixture is saved again as JSON under its name in CustomFluidsDirectory.
            Assert.Equal(Path.Combine(TFCalculator.CustomFluidsDirectory, "Dry Gas.json"), calculator.Mixtures.GetFileName("Dry Gas"));
            Assert.True(File.Exists(calculator.Mixtures.GetFileName("Dry Gas")));

            var json = Path.Combine(directory, "Wet Gas.json");
            File.WriteAllText(json, "{\"components\":[{\"name\":\"Methane\",\"componentSet\":\"All Pure Components\",\"weight\":0.9}," +
                "{\"name\":\"Water\",\"componentSet\":\"All Pure Components\",\"weight\":0.1,\"canFormSolid\":true}]}");
            calculator.ImportMixture(json);
            // Importing the same file twice does not overwrite the first import: the second
            // becomes "Wet Gas (2)", and both stay listed.
            calculator.ImportMixture(json);
            Assert.Empty(calculator.Messages);
            Assert.Equal("Wet Gas (2)", calculator.CustomMixture);
            Assert.Equal(new[] { MixtureList.DefaultMixture, "Dry Gas", "Wet Gas", "Wet Gas (2)" }, calculator.Mixtures.Items);
            Assert.Equal(new[] { ("Methane", 0.9), ("Water", 0.1) }, Composition(calculator));
            // canFormSolid in the JSON reaches the component, and Water in the mixture makes
            // ContainsWater true.
            Assert.True(calculator.UserMixture.ContainsWater && calculator.UserMixture.Items[1].CanFormSolid);
            Assert.Equal(new[] { "Methane", "Water" }, calculator.SelectedComponents.Items.Select(c => c.Name));

            // A component its set does not hold is left out with a message.
            File.WriteAllText(json, "{\"components\":[{\"name\":\"Methane\",\"componentSet\":\"All Pure Components\",\"weight\":1}," +
                "{\"name\":\"Unobtainium\",\"componentSet\":\"All Pure Components\",\"weight\":1}]}");
            // Only the unknown component is dropped. Methane keeps the weight of 1 given in the
            // file, with one ComponentSetDoesNotContainComponent message.
            calculator.ImportMixture(json);
            Assert.IsType<ComponentSetDoesNotContainComponent>(Assert.Single(calculator.Messages));
            Assert.Equal(new[] { ("Methane", 1.0) }, Composition(calculator));
        }

        [Fact]
        public void ExportedJsonIsReadBackByImport()
        {
            var calculator = Start();
            Compose(calculator, ("Methane", 0.7), ("Propane", 0.3));
            // The export file name becomes the name of the imported mixture in the other
            // calculator.
            var fileName = Path.Combine(TFCalculator.CapeOpenDataDirectory, "Custom Mixture 1.json");
            Directory.CreateDirectory(TFCalculator.CapeOpenDataDirectory);
            // This writes the mixture made by Compose, Methane 0.7 and Propane 0.3.
            calculator.ExportJson(fileName);

            var other = Start();
            other.ImportMixture(fileName);
            Assert.Empty(other.Messages);
            Assert.Equal(new[] { ("Methane", 0.7), ("Propane", 0.3) }, Composition(other));
            Assert.Equal("Custom Mixture 1", other.CustomMixture);
            Assert.Contains("Custom Mixture 1", other.Mixtures.Items);

            // A cut-off export is refused with a message and changes nothing.
            var text = File.ReadAllText(fileName);
            // Keeping only the first half of the JSON makes it unreadable. The import must fail
            // without changing the composition or the mixture list.
            File.WriteAllText(fileName, text.Substring(0, text.Length / 2));
            other.ImportMixture(fileName);
            Assert.IsType<DataFileReadError>(Assert.Single(other.Messages));
            Assert.Equal(new[] { ("Methane", 0.7), ("Propane", 0.3) }, Composition(other));
            Assert.Equal(new[] { MixtureList.DefaultMixture, "Custom Mixture 1" }, other.Mixtures.Items);
        }

        [Fact]
        public void SettingsModelsAndUnitsAreLoadedInANewCalculator()
        {
            // This counts calls to the updateUnits callback passed to the calculator.
            int unitUpdates = 0;
            var calculator = Start(() => unitUpdates++);
            Assert.True(calculator.ShowDisclaimer);
            calculator.ShowDisclaimer = false;
            calculator.ShowBipEditWarning = false;
            calculator.ShowElectrolytesNotice = false;
            calculator.LastCustomCaseLoadDirectory = directory;
            calculator.UserModels.AutomaticModelSelection = false;
            calculator.UserModels.FluidModel = FluidModel.SoaveRedlichKwong;
            calculator.UserUnits.PressureUnit = Unit.Bars;
            // Of the settings above, only the pressure unit change calls the callback, and it does
            // so once.
            Assert.Equal(1, unitUpdates);
            // This records an override for Methane under key 1 with the value 191, which a new
            // calculator must read back.
            calculator.UserMixture.ComponentPropertyOverrides["Methane"] = new Dictionary<int, ComponentPropertyOverride>
            {
                [1] = new ComponentPropertyOverride("Methane", 1, double.NaN, 191)
            };
            // SaveUserData writes settings, models, units and overrides at once. The next Start
            // loads them all.
            calculator.SaveUserData();

            var next = Start();
            Assert.Empty(next.Messages);
            Assert.False(next.ShowDisclaimer);
            // The automatic model warning was never changed, so it stays shown.
            Assert.True(next.ShowAutomaticModelWarning);
            Assert.False(next.ShowBipEditWarning);
            Assert.False(next.ShowElectrolytesNotice);
            Assert.Equal(directory, next.LastCustomCaseLoadDirectory);
            Assert.False(next.UserModels.AutomaticModelSelection);
            Assert.Same(FluidModel.SoaveRedlichKwong, next.UserModels.FluidModel);
            Assert.Same(Unit.Bars, next.UserUnits.PressureUnit);
            Assert.Equal(191, next.UserMixture.ComponentPropertyOverrides["Methane"][1].OverrideValue);

            // Settings the user chose not to keep are not written at the end of a run.
            next.ShowAutomaticModelWarning = false;
            // With PersistUserSettings false, SaveGeneralSettings writes nothing. A new calculator
            // therefore still shows the automatic model warning.
            next.PersistUserSettings = false;
            next.SaveGeneralSettings();
            Assert.True(Start().ShowAutomaticModelWarning);
            // ResetWarnings turns all three cleared notices back on.
            next.ResetWarnings();
            Assert.True(next.ShowDisclaimer && next.ShowBipEditWarning && next.ShowElectrolytesNotice);

            // An unreadable units file leaves the default units, with a message.
            File.WriteAllText(TFCalculator.UserUnitsFile, "Pressure\tfurlongs");
            var third = Start();
            Assert.IsType<DataFileReadError>(Assert.Single(third.Messages));
            Assert.Same(Unit.Megapascals, third.UserUnits.PressureUnit);
            Assert.Same(FluidModel.SoaveRedlichKwong, third.UserModels.FluidModel);
        }

        [Fact]
        public void BipOverridesAreKeptWithTheirMixtureOnly()
        {
            var calculator = Start();
            Compose(calculator, ("Methane", 0.7), ("Propane", 0.3));
            // The mixture is saved under a name first, so the BIP override belongs to that
            // mixture.
            calculator.SaveMixture("Custom Mixture 1");
            // As the cubic BIP window does: refresh, edit, close; then Save Settings.
            calculator.UserMixture.CubicBipVle.Refresh();
            calculator.UserMixture.CubicBipVle.Items[0].C0 = 0.05;
            calculator.UserMixture.CubicBipVle.UpdateOverridesLookup();
            calculator.SaveUserData();

            var next = Start();
            // The next calculator starts with the saved mixture, and with it the 0.05 override.
            Assert.Equal(0.05, next.UserMixture.CubicBipVle.Items[0].C0);
            next.LoadMixture(MixtureList.DefaultMixture);
            Compose(next, ("Methane", 0.5), ("Propane", 0.5));
            // A new mixture of the same two components starts with C0 at 0, so the override stays
            // with "Custom Mixture 1" only.
            Assert.Equal(0, next.UserMixture.CubicBipVle.Items[0].C0);
        }

        [Fact]
        public void UserDataAreDeleted()
        {
            var calculator = Start();
            // Importing the case creates both a custom component set and a mixture named "Case",
            // so there is something to delete.
            WriteCase(Path.Combine(directory, "Case"), symmetric: true);
            Assert.True(COPUtilities.TryImportCase(calculator, Path.Combine(directory, "Case")));

            // This removes every custom set file and leaves only the built-in set, which becomes
            // the set in use. The mixture returns to the empty default.
            calculator.DeleteUserComponentSets();
            Assert.Empty(calculator.Messages);
            Assert.Empty(Directory.GetFiles(TFCalculator.CustomComponentSetsDirectory));
            Assert.Equal(new[] { Dll.ComponentSet.AllPureComponents.Name }, calculator.ComponentSets.Items.Select(set => set.Name));
            Assert.Same(calculator.ComponentSets.Items[0], calculator.ComponentSet);
            Assert.Equal(MixtureList.DefaultMixture, calculator.CustomMixture);
            Assert.Empty(calculator.UserMixture.Items);

            // Deleting all user data: the folders go, then the session is rebuilt from them.
            Assert.Contains("Case", calculator.Mixtures.Items);
            // These steps run in the order used when all user data are deleted: remove the fluids
            // folder, reset the session and warnings, then rebuild the set and mixture lists from
            // disk.
            Directory.Delete(TFCalculator.CustomFluidsDirectory, true);
            calculator.Reset();
            calculator.ResetWarnings();
            calculator.RefreshUserComponentSets();
            calculator.RefreshMixtures();
            Assert.Equal(new[] { MixtureList.DefaultMixture }, calculator.Mixtures.Items);

            // With nothing left to delete, deleting again is harmless.
            calculator.DeleteUserComponentSets();
            Assert.Empty(calculator.Messages);
        }

        [Fact]
        public void CustomCaseFolderIsImported()
        {
            var calculator = Start();
            var folder = Path.Combine(directory, "Case");
            WriteCase(folder, symmetric: true);

            // If the import fails, the second argument lists the message bodies, so the reason is
            // shown.
            Assert.True(COPUtilities.TryImportCase(calculator, folder), string.Join("; ", calculator.Messages.Select(m => m.Body)));
            Assert.Empty(calculator.Messages);
            var set = Assert.IsType<CustomComponentSet>(calculator.ComponentSet);
            Assert.Equal("Case", set.Name);
            Assert.True(File.Exists(Path.Combine(TFCalculator.CustomComponentSetsDirectory, "Case.json")));
            var methane = set.FromName("Methane");
            var decane = set.FromName("Decane");
            // The file gives a critical pressure of 45.4, and the set holds 45.4 × 0.101325 ≈
            // 4.6001.
            Assert.Equal(45.4 * 0.101325, methane.CriticalPressure, 6);
            // The FrostDB row gives -29.7 for Decane, and the set holds it plus 273.15, which is
            // 243.45.
            Assert.Equal(-29.7 + 273.15, decane.TriplePointTemperature, 6);
            // Methane has no row in FrostDB.csv, so its triple point temperature is NaN.
            Assert.True(double.IsNaN(methane.TriplePointTemperature));
            // K1 comes from the 0.05 in the first value column of eoskij_in.txt.
            Assert.Equal(0.05, set.CubicBipVle.Get(methane, decane).K1);
            Assert.Equal("Case", calculator.CustomMixture);
            Assert.Equal(new[] { ("Methane", 0.8), ("Decane", 0.2) }, Composition(calculator));
            Assert.Equal(new[] { methane, decane }, calculator.SelectedComponents.Items);

            // Imported again with mass fractions shown, the case takes new names and its mole
            // fractions become mass fractions.
            calculator.UserUnits.CompositionUnit = Unit.KilogramsPerKilogram;
            Assert.True(COPUtilities.TryImportCase(calculator, folder));
            Assert.Equal("Case (2)", calculator.ComponentSet.Name);
            Assert.Equal("Case (2)", calculator.CustomMixture);
            // Worked values: 0.8 × 16.043 = 12.8344 and 0.2 × 142.28 = 28.456, so Methane's mass
            // fraction is 12.8344 / 41.2904 ≈ 0.3108.
            double methaneMass = 0.8 * 16.043, decaneMass = 0.2 * 142.28;
            Assert.Equal(methaneMass / (methaneMass + decaneMass), calculator.UserMixture.Items[0].Weight, 12);

            // Unequal pairwise parameters are refused before the set is kept.
            var asymmetric = Path.Combine(directory, "Asymmetric");
            // The values 0.05 and 0.06 for the same pair are unequal, so the import fails with one
            // CopAsymmetricBips message and no "Asymmetric" set is added.
            WriteCase(asymmetric, symmetric: false);
            Assert.False(COPUtilities.TryImportCase(calculator, asymmetric));
            Assert.IsType<CopAsymmetricBips>(Assert.Single(calculator.Messages));
            Assert.Null(calculator.ComponentSets.FromName("Asymmetric"));
        }

        [Fact]
        public void UserFeedReachesTheDll()
        {
            var calculator = Start();
            Compose(calculator, ("Methane", 0.9), ("Ethane", 0.1));

            // This sends the mixture to the DLL. The values the DLL returns for index 5 must then
            // match each component's MolarMass, in mixture order.
            Assert.True(calculator.TrySetDllUserFeed());
            Assert.Equal(calculator.ComponentSet.FromName("Methane").MolarMass, Dll.Wrapper.GetComponentProperty(5, 1));
            Assert.Equal(calculator.ComponentSet.FromName("Ethane").MolarMass, Dll.Wrapper.GetComponentProperty(5, 2));
            Assert.True(Dll.Wrapper.Flash(1, 0.1, 400, out int phases, calculator.Messages));
            Assert.Equal(1, phases);
            // Rounding to 12 places lets the phase vector be compared exactly with the 0.9 and 0.1
            // that were entered.
            Assert.Equal(new[] { 0.9, 0.1 }, Dll.Wrapper.GetPhaseVector(1, 2, 1).Select(x => Math.Round(x, 12)));

            // Amounts in mass fractions reach the DLL as mole fractions.
            calculator.UserUnits.CompositionUnit = Physical.Unit.KilogramsPerKilogram;
            // In mass fraction units the weights are treated as mass fractions. Dividing each by
            // its molar mass and normalising gives the mole fraction the DLL should hold.
            double methane = 0.9 / calculator.UserMixture.Items[0].MolarMass, ethane = 0.1 / calculator.UserMixture.Items[1].MolarMass;
            Assert.True(calculator.TrySetDllUserFeed());
            Assert.True(Dll.Wrapper.Flash(1, 0.1, 400, out phases, calculator.Messages));
            Assert.Equal(methane / (methane + ethane), Dll.Wrapper.GetPhaseVector(1, 2, 1)[0], 12);

            // A negative amount is refused by the DLL, with a message.
            calculator.UserMixture.Items[1].Weight = -0.1;
            Assert.False(calculator.TrySetDllUserFeed());
            Assert.NotEmpty(calculator.Messages);
        }

        /// <summary>
        /// Writes a case folder: component properties, the solid-phase table, the pairwise
        /// parameters and one composition.
        /// </summary>
        private static void WriteCase(string folder, bool symmetric)
        {
            Directory.CreateDirectory(folder);
            // The file begins with the component count, 2. Each component then has a header line
            // and two lines of numbers, followed by a blank line.
            File.WriteAllText(Path.Combine(folder, "eosprop_in.txt"),
                "2\n" +
                "1 1 Methane\n190.56 45.4 0.011 16.043\n19.25 0.0523 1.197e-5 -1.132e-8\n\n" +
                "2 2 Decane\n617.7 20.8 0.488 142.28\n-7.913 0.961 -5.288e-4 1.131e-7\n\n");
            // This fills the four later column groups of the Decane row with the same value that
            // the first group uses for Dv and DCpm.
            const string none = ",-32767,-32767,-32767,-32767,-32767";
            File.WriteAllText(Path.Combine(folder, "FrostDB.csv"),
                "Name,Tt,DHm,Pt,Dv,DCpm,Tt1,DHm1,Pt1,Dv1,DCpm1,Tt2,DHm2,Pt2,Dv2,DCpm2,Tt3,DHm3,Pt3,Dv3,DCpm3,Tt4,DHm4,Pt4,Dv4,DCpm4\n" +
                "Decane,-29.7,28710,0.0014,-32767,-32767" + none + none + none + none + "\n");
            // With symmetric false the pair's two values differ, 0.05 and 0.06, which the import
            // refuses.
            File.WriteAllText(Path.Combine(folder, "eoskij_in.txt"),
                "1 2 0.05 " + (symmetric ? "0.05" : "0.06") + " ! Methane Decane\n");
            // The last two lines give the mole amounts of components 1 and 2, which become the 0.8
            // and 0.2 mixture.
            File.WriteAllText(Path.Combine(folder, "Frostin.txt"),
                "2\n5.0\n300.0\n0\n0\n1 0.8 ! Methane\n2 0.2 ! Decane\n");
        }
    }
}
