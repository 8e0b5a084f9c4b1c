/*
 * The controller's mixture side: the user's mixture and model selection, and the feed that loads
 * them into the native DLL. The feed follows a fixed order: reset, built-in components, the other
 * components, the amounts (when there are any), the models, then the mixture's overrides and
 * binary parameters; the first step that fails resets the feed again and queues a message.
 */
using System;
using System.Linq;
using ThermoFAST.Dll;
using ThermoFAST.Message;
using ThermoFAST.Models;
using ThermoFAST.PureFluid;

namespace ThermoFAST
{
    public partial class TFCalculator
    {
        /// <summary>The mixture the user composes.</summary>
        public Mixture.Mixture UserMixture { get; private set; }

        /// <summary>The models the calculations use.</summary>
        public UserModels UserModels { get; private set; }

        partial void InitialiseMixture()
        {
            UserMixture = new Mixture.Mixture(this);
            UserModels = new UserModels(this);
        }

        /// <summary>
        /// Makes the user mixture hold the selected components, in selection order: components
        /// that stay keep their alias and amount, new ones start at zero.
        /// </summary>
        public void UpdateUserMixtureFromSelectedComponents()
        {
            var previous = UserMixture.Items.ToList();
            UserMixture.Items.Clear();
            foreach (var component in SelectedComponents.Items)
            {
                var kept = previous.FirstOrDefault(c => c.FluidComponent == component);
                UserMixture.AddComponent(kept ?? new Mixture.MixtureComponent(component, 0, false));
            }
            UserMixture.CompleteAdding();
            RefreshUserMixtureState();
        }

        /// <summary>
        /// Makes the selection hold the user mixture's components, and the available list the rest.
        /// </summary>
        public void UpdateSelectedComponentsFromUserMixture()
        {
            SelectedComponents.Items.Clear();
            foreach (var component in UserMixture.Items) SelectedComponents.Items.Add(component.FluidComponent);
            RefreshAvailableComponents();
        }

        /// <summary>
        /// Brings what follows from the mixture up to date after it was built: its automatic
        /// model choice and its binary tables.
        /// </summary>
        public void RefreshUserMixtureState()
        {
            if (UserModels.AutomaticModelSelection)
                UserModels.SelectAutomatically(UserMixture.Items.Select(c => c.FluidComponent));
            UserMixture.RefreshBinaryAttributes();
        }

        /// <summary>
        /// Loads the user mixture, its overrides and the models into the DLL. False, with
        /// messages queued, when the DLL refuses a step; warn tells the user when the models had
        /// to be chosen again.
        /// </summary>
        public bool TrySetDllUserFeed(bool warn = true)
        {
            using var operation = DllOperation.Enter();
            var mixture = UserMixture;
            mixture.FeedLoaded = false;
            if (!Wrapper.ResetUserFeed(Messages)) return false;
            bool loaded = false;
            try
            {
                loaded = TryLoadDllUserFeed(warn);
            }
            catch (ArgumentException exception)
            {
                Messages.Enqueue(new LibraryError("Unable to load the mixture: " + exception.Message));
            }
            finally
            {
                if (!loaded) Wrapper.ResetUserFeed(Messages);
            }
            mixture.FeedLoaded = loaded;
            return loaded;
        }

        private bool TryLoadDllUserFeed(bool warn)
        {
            var mixture = UserMixture;
            mixture.CompleteAdding();
            if (mixture.Count == 0) return true;
            var builtins = mixture.Items.Where(c => c.FluidComponent is BuiltinComponent).OrderBy(c => c.DllIndex).ToList();
            if (builtins.Count > 0 && !Wrapper.SetFeedBuiltinComponents(builtins.Count,
                    builtins.Select(c => ((BuiltinComponent)c.FluidComponent).Id).ToArray(), builtins.Select(c => c.CanFormSolid).ToArray(), Messages))
                return false;
            int error = 0;
            var pseudo = mixture.Items.Where(c => c.FluidComponent is Pseudocomponent).OrderBy(c => c.DllIndex).ToList();
            if (pseudo.Count > 0)
            {
                // 21 values per column, the component's own feed fraction first; a name ending in
                // '#' allows solids.
                int count = pseudo.Count;
                var properties = new double[21, count];
                double total = mixture.TotalWeight > 0 ? mixture.TotalWeight : 1;
                for (int j = 0; j < count; j++)
                {
                    var values = ((Pseudocomponent)pseudo[j].FluidComponent).DllPropertyArray(pseudo[j].Weight / total);
                    for (int i = 0; i < 21; i++) properties[i, j] = values[i];
                }
                var names = Dll.Utility.AsciiStringArrayTo2DByteArray(pseudo.Select(c => c.Name.ToLower() + (c.CanFormSolid ? "#" : "")).ToArray(), 64, count);
                var solidNames = Dll.Utility.AsciiStringArrayTo2DByteArray(pseudo.Select(c => ((Pseudocomponent)c.FluidComponent).SolidFormationName).ToArray(), 64, count);
                Subroutine.tf_set_feed_pseudo_comps_c(ref count, properties, names, solidNames, ref error);
                if (error != 0) { Messages.Enqueue(new DllError(error)); return false; }
            }
            var custom = mixture.Items.Where(c => c.FluidComponent is CustomComponent).OrderBy(c => c.DllIndex).ToList();
            if (custom.Count > 0 && !TrySetDllCustomComponents(custom)) return false;
            if (mixture.TotalWeight > 0)
            {
                var weights = new double[mixture.DllComponentCount];
                foreach (var component in mixture.Items) weights[component.DllIndex - 1] = component.Weight;
                if (!Wrapper.SetFeedWeights(weights.Length, weights, Messages)) return false;
            }
            if (!UserModels.TrySetDllModels(warn)) return false;
            error = mixture.SetDllOverrides();
            if (error == 0) return true;
            Messages.Enqueue(new DllError(error));
            return false;
        }

        /// <summary>
        /// Loads custom components: 17 properties each, their names lower-case joined by '|', then
        /// each one's heat-capacity polynomial and the optional properties it has.
        /// </summary>
        private bool TrySetDllCustomComponents(System.Collections.Generic.List<Mixture.MixtureComponent> custom)
        {
            int count = custom.Count, error = 0;
            var properties = new double[17, count];
            for (int j = 0; j < count; j++)
            {
                var values = ((CustomComponent)custom[j].FluidComponent).DllPropertyArray();
                for (int i = 0; i < 17; i++) properties[i, j] = values[i];
            }
            var names = System.Text.Encoding.ASCII.GetBytes(string.Join("|", custom.Select(c => c.Name.ToLower())));
            int characters = names.Length;
            Subroutine.tf_set_feed_custom_comps_c(ref count, ref characters, names, properties, custom.Select(c => c.CanFormSolid ? 1 : 0).ToArray(), ref error);
            foreach (var component in custom)
            {
                if (error != 0) break;
                var fluid = (CustomComponent)component.FluidComponent;
                int position = component.DllIndex, vector = 1, length = fluid.PolynomialHeatCapacityCoefficients.Length;
                if (length > 0)
                    Subroutine.tf_set_component_property_vector_c(ref vector, ref length, ref position, fluid.PolynomialHeatCapacityCoefficients, ref error);
                foreach (int index in CustomComponent.OptionalPropertyIndices)
                {
                    int attribute = index;
                    double value = fluid.GetOptionalProperty(index);
                    if (error == 0 && !double.IsNaN(value))
                        Subroutine.tf_set_component_property_c(ref attribute, ref position, ref value, ref error);
                }
            }
            if (error == 0) return true;
            Messages.Enqueue(new DllError(error));
            return false;
        }
    }
}
