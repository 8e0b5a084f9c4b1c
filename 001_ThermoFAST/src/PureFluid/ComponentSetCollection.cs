/*
 * The component sets the user can choose from: the built-in set first, then the pseudocomponent
 * sets and custom component sets read from their folders in the user data folder, and any set
 * added since. Set names are unique, ignoring case, as their file names are.
 */
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using ThermoFAST.Message;

namespace ThermoFAST.PureFluid
{
    /// <summary>
    /// The registry of component sets.
    /// </summary>
    public class ComponentSetCollection
    {
        private readonly TFCalculator calculator;

        /// <summary>
        /// The sets, the built-in set first.
        /// </summary>
        public ObservableCollection<IComponentSet<Component>> Items { get; } = new ObservableCollection<IComponentSet<Component>>();

        /// <summary>
        /// Builds the registry with the built-in set only.
        /// </summary>
        public ComponentSetCollection(TFCalculator calculator)
        {
            this.calculator = calculator;
            Items.Add(BuiltinComponentSet.AllPureComponents);
        }

        /// <summary>
        /// The set of this name, ignoring case, or null.
        /// </summary>
        public IComponentSet<Component> FromName(string name)
        {
            return Items.FirstOrDefault(item => string.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// A name no set has: the name itself, or the name followed by " (N)".
        /// </summary>
        public string GetUniqueName(string name)
        {
            string unique = name;
            for (int counter = 2; FromName(unique) != null; counter++)
                unique = name + " (" + counter + ")";
            return unique;
        }

        /// <summary>Adds a set at the end.</summary>
        public void Add(IComponentSet<Component> set) => Items.Add(set);

        /// <summary>Removes a set.</summary>
        public void Remove(IComponentSet<Component> set) => Items.Remove(set);

        /// <summary>
        /// Gives a set a new name; the list shows it under that name.
        /// </summary>
        public void Rename(IComponentSet<Component> set, string newName)
        {
            set.Name = newName;
            int index = Items.IndexOf(set);
            if (index >= 0)
                Items[index] = set;
        }

        /// <summary>
        /// Rereads the pseudocomponent sets from their folder, in place of those held. A file
        /// that cannot be read is left out with a message.
        /// </summary>
        public void LoadPseudocomponentSets()
        {
            Reload<PseudocomponentSet>(TFCalculator.PseudocomponentSetsDirectory, "*.txt", PseudocomponentSet.Load);
        }

        /// <summary>
        /// Rereads the custom component sets from their folder, in place of those held. A file
        /// that cannot be read is left out with a message.
        /// </summary>
        public void LoadCustomComponentSets()
        {
            Reload<CustomComponentSet>(TFCalculator.CustomComponentSetsDirectory, "*.json", path => CustomComponentSet.Load(calculator, path));
        }

        private void Reload<T>(string directory, string pattern, Func<string, IComponentSet<Component>> load)
        {
            var files = Directory.Exists(directory) ? Directory.GetFiles(directory, pattern) : new string[0];
            foreach (var set in Items.OfType<T>().Cast<IComponentSet<Component>>().ToList())
                Items.Remove(set);
            foreach (var file in files.OrderBy(file => file, StringComparer.OrdinalIgnoreCase))
            {
                try
                {
                    var set = load(file);
                    set.Name = GetUniqueName(set.Name);
                    Add(set);
                }
                catch (Exception exception)
                {
                    calculator.Messages.Enqueue(new DataFileReadError(file, exception.Message));
                }
            }
        }
    }
}
