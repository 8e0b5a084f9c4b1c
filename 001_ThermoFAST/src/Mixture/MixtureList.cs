/*
 * The names of the user's saved mixtures. Each saved mixture is one file in the custom fluids
 * folder, <name>.json, or a <name>.txt composition table of an earlier version; the list shows them
 * after the default mixture, which has no file and can be neither saved over nor deleted.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;

namespace ThermoFAST.Mixture
{
    /// <summary>
    /// The saved mixtures by name, with the default mixture first.
    /// </summary>
    public class MixtureList
    {
        /// <summary>The name of the unsaved mixture the program starts with.</summary>
        public const string DefaultMixture = "Default";

        /// <summary>The names, the default mixture first and the saved ones in order.</summary>
        public ObservableCollection<string> Items { get; } = new ObservableCollection<string> { DefaultMixture };

        /// <summary>
        /// Rereads the names from the files in the custom fluids folder.
        /// </summary>
        public void Refresh()
        {
            var names = Directory.Exists(TFCalculator.CustomFluidsDirectory)
                ? Directory.GetFiles(TFCalculator.CustomFluidsDirectory)
                    .Where(IsMixtureFile)
                    .Select(Path.GetFileNameWithoutExtension)
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                    .OrderBy(name => name, StringComparer.OrdinalIgnoreCase)
                    .ToList()
                : new List<string>();
            Items.Clear();
            Items.Add(DefaultMixture);
            foreach (var name in names)
                Items.Add(name);
        }

        /// <summary>Whether a name is in the list, ignoring case.</summary>
        public bool Contains(string name)
        {
            return Items.Any(item => string.Equals(item, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// The name as the list holds it, matched ignoring case; the name itself if not listed.
        /// </summary>
        public string Find(string name)
        {
            return Items.FirstOrDefault(item => string.Equals(item, name, StringComparison.OrdinalIgnoreCase)) ?? name;
        }

        /// <summary>
        /// Adds a name in its place in the order, unless it is there already.
        /// </summary>
        public void Add(string name)
        {
            if (Contains(name))
                return;
            int index = 1;
            while (index < Items.Count && StringComparer.OrdinalIgnoreCase.Compare(Items[index], name) < 0)
                index++;
            Items.Insert(index, name);
        }

        /// <summary>
        /// The file of a saved mixture: its .json file, or its .txt file where only that exists;
        /// null for the default mixture.
        /// </summary>
        public string GetFileName(string name)
        {
            if (string.IsNullOrEmpty(name) || name == DefaultMixture)
                return null;
            string json = Path.Combine(TFCalculator.CustomFluidsDirectory, Find(name) + ".json");
            string text = Path.ChangeExtension(json, ".txt");
            return !File.Exists(json) && File.Exists(text) ? text : json;
        }

        /// <summary>
        /// The name offered for a new mixture: the first free "Custom Mixture N".
        /// </summary>
        public string GetDefaultName()
        {
            int counter = 1;
            while (Contains("Custom Mixture " + counter))
                counter++;
            return "Custom Mixture " + counter;
        }

        /// <summary>
        /// A name not yet in the list: the name itself, or the name followed by " (N)".
        /// </summary>
        public string GetUniqueName(string name)
        {
            string unique = name;
            for (int counter = 2; Contains(unique); counter++)
                unique = name + " (" + counter + ")";
            return unique;
        }

        /// <summary>
        /// Deletes a saved mixture's file and takes its name off the list; the default mixture
        /// stays.
        /// </summary>
        public void Remove(string name)
        {
            string fileName = GetFileName(name);
            if (fileName == null)
                return;
            File.Delete(fileName);
            Items.Remove(Find(name));
        }

        static bool IsMixtureFile(string fileName)
        {
            string extension = Path.GetExtension(fileName);
            return string.Equals(extension, ".json", StringComparison.OrdinalIgnoreCase)
                || string.Equals(extension, ".txt", StringComparison.OrdinalIgnoreCase);
        }
    }
}
