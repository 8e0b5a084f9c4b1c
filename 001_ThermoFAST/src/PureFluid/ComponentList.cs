/*
 * A list of components shown on the Fluid tab: the components of the current set still
 * available, or those selected for the mixture. The engine takes at most 50 components, counted
 * through DllComponentCount.
 */
using System.Collections.ObjectModel;
using System.Linq;

namespace ThermoFAST.PureFluid
{
    /// <summary>
    /// An observable list of components.
    /// </summary>
    public class ComponentList
    {
        /// <summary>The components, in the order shown.</summary>
        public ObservableCollection<Component> Items { get; } = new ObservableCollection<Component>();

        /// <summary>The number of engine components the list occupies.</summary>
        public int DllComponentCount => Items.Sum(item => item.DllComponentCount);
    }
}
