/*
 * The user's mixtures: the list of saved mixtures and the one in use, saving and loading them in
 * the custom fluids folder, importing a mixture file (.json as Save writes it, or .txt as the
 * composition table the mixture copies to the clipboard) and exporting the current one as JSON,
 * for the program itself or for CAPE-OPEN. A mixture read in becomes the selection of the Fluid
 * tab, and the calculators' outputs no longer hold.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using ThermoFAST.Message;
using ThermoFAST.Mixture;

namespace ThermoFAST
{
    public partial class TFCalculator
    {
        private string customMixture = MixtureList.DefaultMixture;

        /// <summary>The saved mixtures by name.</summary>
        public MixtureList Mixtures { get; } = new MixtureList();

        /// <summary>
        /// The name of the mixture in use: a saved mixture, or the default one.
        /// </summary>
        public string CustomMixture
        {
            get => customMixture;
            set
            {
                customMixture = value;
                OnPropertyChanged(nameof(CustomMixture));
            }
        }

        /// <summary>
        /// Saves the user mixture as a named mixture in the custom fluids folder and makes it the
        /// mixture in use.
        /// </summary>
        public void SaveMixture(string name)
        {
            Directory.CreateDirectory(CustomFluidsDirectory);
            UserMixture.Save(Path.Combine(CustomFluidsDirectory, name + ".json"));
            Mixtures.Add(name);
            CustomMixture = name;
        }

        /// <summary>
        /// Makes a saved mixture, or the empty default one, the mixture in use and selects its
        /// components. A file that cannot be read queues a message and changes nothing.
        /// </summary>
        public void LoadMixture(string name)
        {
            if (name == MixtureList.DefaultMixture)
            {
                UserMixture.Clear();
            }
            else if (!TryReadMixture(Mixtures.GetFileName(name)))
            {
                return;
            }
            CustomMixture = Mixtures.Find(name);
            UseLoadedMixture();
        }

        /// <summary>
        /// Reads a mixture file from anywhere into the user mixture and saves it among the named
        /// mixtures, under the file's name made unique. A file that cannot be read queues a message
        /// and changes nothing.
        /// </summary>
        public void ImportMixture(string fileName)
        {
            if (!TryReadMixture(fileName))
                return;
            UseLoadedMixture();
            SaveMixture(Mixtures.GetUniqueName(Path.GetFileNameWithoutExtension(fileName)));
        }

        /// <summary>
        /// Writes the user mixture as JSON, the form a saved mixture has and ImportMixture reads;
        /// the CAPE-OPEN export writes the same into CapeOpenDataDirectory.
        /// </summary>
        public void ExportJson(string fileName)
        {
            UserMixture.Save(fileName);
        }

        /// <summary>
        /// Rereads the saved mixtures' names; the mixture in use stays if its file is still there,
        /// else the name returns to the default mixture.
        /// </summary>
        public void RefreshMixtures()
        {
            string current = CustomMixture;
            Mixtures.Refresh();
            CustomMixture = Mixtures.Contains(current) ? current : MixtureList.DefaultMixture;
        }

        /// <summary>
        /// Selects the components of a mixture just read and brings what follows from it up to
        /// date; the binary parameter overrides of the mixture before are dropped.
        /// </summary>
        void UseLoadedMixture()
        {
            UserMixture.BipOverrides = null;
            UpdateSelectedComponentsFromUserMixture();
            RefreshUserMixtureState();
            InvalidateCalculatorOutputs();
        }

        /// <summary>
        /// Marks every calculator's output as no longer valid and has the host hide it.
        /// </summary>
        public void InvalidateCalculatorOutputs()
        {
            InvalidateOutputs();
            HideInvalidCalculationOutputs?.Invoke();
        }

        /// <summary>
        /// Marks the output of each calculator as invalid; the calculators' part of the class
        /// implements it.
        /// </summary>
        partial void InvalidateOutputs();

        /// <summary>
        /// Reads a mixture file into the user mixture by its extension: .txt as the composition
        /// table, anything else as the JSON that Save writes. A file that cannot be read queues a
        /// message and leaves the user mixture as it was.
        /// </summary>
        bool TryReadMixture(string fileName)
        {
            try
            {
                string text = File.ReadAllText(fileName);
                if (string.Equals(Path.GetExtension(fileName), ".txt", StringComparison.OrdinalIgnoreCase))
                {
                    UserMixture.PopulateFromString(text);
                    return true;
                }
                var components = ReadMixtureJson(text);
                UserMixture.Clear();
                foreach (var component in components)
                    UserMixture.AddComponent(component);
                UserMixture.CompleteAdding();
                return true;
            }
            catch (Exception exception) when (exception is IOException || exception is UnauthorizedAccessException
                || exception is JsonException || exception is KeyNotFoundException || exception is InvalidOperationException)
            {
                Messages.Enqueue(new DataFileReadError(fileName, exception.Message));
                return false;
            }
        }

        /// <summary>
        /// The components of a mixture in the JSON form Save writes; a component its set does not
        /// hold is left out with a message.
        /// </summary>
        List<MixtureComponent> ReadMixtureJson(string text)
        {
            var components = new List<MixtureComponent>();
            using (var document = JsonDocument.Parse(text))
            {
                foreach (var entry in document.RootElement.GetProperty("components").EnumerateArray())
                {
                    string name = entry.GetProperty("name").GetString();
                    string setName = entry.GetProperty("componentSet").GetString();
                    var component = ComponentSets.FromName(setName)?.FromName(name);
                    if (component == null)
                    {
                        Messages.Enqueue(new ComponentSetDoesNotContainComponent(setName, name));
                        continue;
                    }
                    var mixtureComponent = new MixtureComponent(component, entry.GetProperty("weight").GetDouble(),
                        entry.TryGetProperty("canFormSolid", out var solid) && solid.GetBoolean());
                    if (entry.TryGetProperty("alias", out var alias))
                        mixtureComponent.Alias = alias.GetString();
                    components.Add(mixtureComponent);
                }
            }
            return components;
        }
    }
}
