/*
 * The renames and removals of one edit of a custom component set, taken before the set is rebuilt,
 * and applied afterwards to what refers to the old set: the selected components, the user mixture,
 * and the saved mixtures whose components name the set and its components.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json.Nodes;

namespace ThermoFAST.PureFluid
{
    /// <summary>
    /// The changes of one edit of a custom component set.
    /// </summary>
    public class CustomComponentSetChanges
    {
        private readonly string oldSetName;
        private readonly string newSetName;
        private readonly Dictionary<string, string> newComponentNames;

        /// <summary>
        /// Records the edit of a set: its new name and each old component's new name (null where
        /// the component was removed).
        /// </summary>
        public CustomComponentSetChanges(CustomComponentSet componentSet, string newSetName, Dictionary<Component, string> oldComponentToNewName)
        {
            oldSetName = componentSet.Name;
            this.newSetName = newSetName;
            newComponentNames = oldComponentToNewName.ToDictionary(pair => pair.Key.Name, pair => pair.Value, StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Puts the rebuilt components (null where removed) in place of the old ones in the
        /// selection and the user mixture, where each keeps its alias, amount and solid flag, and
        /// rewrites the saved mixtures that use the set.
        /// </summary>
        public void Apply(TFCalculator calculator, Dictionary<Component, Component> oldToNewComponent)
        {
            var selected = calculator.SelectedComponents.Items;
            for (int i = selected.Count - 1; i >= 0; i--)
            {
                if (!oldToNewComponent.TryGetValue(selected[i], out var component))
                    continue;
                if (component == null)
                    selected.RemoveAt(i);
                else
                    selected[i] = component;
            }
            calculator.RefreshAvailableComponents();
            var mixture = calculator.UserMixture;
            for (int i = mixture.Items.Count - 1; i >= 0; i--)
            {
                var old = mixture.Items[i];
                if (!oldToNewComponent.TryGetValue(old.FluidComponent, out var component))
                    continue;
                if (component == null)
                    mixture.Items.RemoveAt(i);
                else
                    mixture.Items[i] = new Mixture.MixtureComponent(component, old.Weight, old.CanFormSolid) { Alias = old.Alias, Owner = mixture };
            }
            mixture.FeedLoaded = false;
            mixture.CompleteAdding();

            if (!Directory.Exists(TFCalculator.CustomFluidsDirectory))
                return;
            foreach (var file in Directory.GetFiles(TFCalculator.CustomFluidsDirectory, "*.json"))
                RewriteMixture(file);
        }

        private void RewriteMixture(string file)
        {
            JsonNode mixture;
            try
            {
                mixture = JsonNode.Parse(File.ReadAllText(file));
            }
            catch (Exception exception) when (exception is System.Text.Json.JsonException || exception is IOException)
            {
                return;
            }
            if (!(mixture?["components"] is JsonArray components))
                return;

            var changed = false;
            foreach (var entry in components.OfType<JsonObject>().ToList())
            {
                if (!string.Equals((string)entry["componentSet"], oldSetName, StringComparison.OrdinalIgnoreCase))
                    continue;
                changed = true;
                if (newComponentNames.TryGetValue((string)entry["name"] ?? "", out var newName) && newName == null)
                {
                    components.Remove(entry);
                    continue;
                }
                entry["componentSet"] = newSetName;
                if (newName != null)
                    entry["name"] = newName;
            }
            if (changed)
                File.WriteAllText(file, mixture.ToJsonString());
        }
    }
}
