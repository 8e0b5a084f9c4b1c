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
            if (mixture.TotalWeight > 0)
            {
                var weights = new double[mixture.DllComponentCount];
                foreach (var component in mixture.Items) weights[component.DllIndex - 1] = component.Weight;
                if (!Wrapper.SetFeedWeights(weights.Length, weights, Messages)) return false;
            }
            if (!UserModels.TrySetDllModels(warn)) return false;
            int error = mixture.SetDllOverrides();
            if (error == 0) return true;
            Messages.Enqueue(new DllError(error));
            return false;
        }
    }
}
