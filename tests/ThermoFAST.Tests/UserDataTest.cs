using System;
using System.IO;
using System.Linq;

namespace ThermoFAST.Tests
{
    /// <summary>
    /// A test on a user-data folder of its own, with the controller built as the main window
    /// builds it; the folder is deleted afterwards.
    /// </summary>
    public abstract class UserDataTest : IDisposable
    {
        private readonly string directory = Path.Combine(Path.GetTempPath(), "ThermoFAST.Tests." + Guid.NewGuid().ToString("N"));
        protected readonly TFCalculator controller;

        protected UserDataTest()
        {
            TFCalculator.ConfigureUserDataDirectory(directory);
            controller = new TFCalculator(TFCalculator.HostApplication.Desktop, null, null);
        }

        public void Dispose()
        {
            if (Directory.Exists(directory))
                Directory.Delete(directory, true);
        }

        /// <summary>Selects components of the current set and gives them amounts, as the Fluid and Composition tabs do.</summary>
        protected void Compose(params (string Name, double Weight)[] components)
        {
            foreach (var (name, _) in components)
                controller.SelectedComponents.Items.Add(controller.ComponentSet.FromName(name));
            controller.UpdateUserMixtureFromSelectedComponents();
            foreach (var (name, weight) in components)
                controller.UserMixture.Items.Single(c => c.Name == name).Weight = weight;
        }
    }
}
