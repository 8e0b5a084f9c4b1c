/*
 * Asks before a user component set is deleted, listing the mixtures deleted with it.
 */
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.Message
{
    /// <summary>
    /// Delete Component Set
    /// </summary>
    public class ConfirmDeleteComponentSet : Question
    {
        public ConfirmDeleteComponentSet(string componentSetName, IEnumerable<string> dependentMixtures)
            : base("Delete the component set \"" + componentSetName + "\"?" + (dependentMixtures.Any() ? "\n\nThese mixtures use it and will be deleted too:\n" + string.Join("\n", dependentMixtures) : ""), "Delete Component Set")
        {
        }
    }
}
