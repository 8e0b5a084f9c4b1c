/*
 * Stand-in for the native calculation DLL: what the mixture's feed sets and reads beyond the
 * components and weights. The models chosen for the feed (ids as ThermoFAST.Enum numbers them),
 * the integer parameters of a feed component (5, the ideal-gas model), its flags (1-3: the small,
 * large sI and large sII hydrate cages it may occupy; by default every cage for a hydrate former)
 * and the binary interaction vectors as they stand (vectors 1-9 default to zero, the Helmholtz
 * reducing parameters, vector 10, to one).
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace ThermoFAST.Dll
{
    public static partial class Subroutine
    {
        /// <summary>The models set for the feed: fluid, solid, hydrate, hydrate structure, transport, mixing rule, cubic BIP type.</summary>
        internal static int[] Models = { 20, 1, 5, 0, 2, 1, 0 };

        private static readonly ConditionalWeakTable<FeedComponent, Dictionary<int, int>> flags =
            new ConditionalWeakTable<FeedComponent, Dictionary<int, int>>();

        /// <summary>
        /// Sets the models the calculations use; an id outside the model lists is refused.
        /// </summary>
        public static void tf_set_models_c(ref int fluid, ref int solid, ref int hydrate, ref int hydrateStructure,
            ref int transport, ref int mixingRule, ref int cubicBipType, ref int error)
        {
            bool known = Array.IndexOf(new[] { 1, 10, 11, 12, 13, 14, 15, 19, 20, 21, 22, 23, 24, 28, 29, 30, 31 }, fluid) >= 0
                && solid >= 1 && solid <= 3 && hydrate >= 1 && hydrate <= 5 && hydrateStructure >= 0 && hydrateStructure <= 3
                && transport >= 1 && transport <= 3 && mixingRule >= 1 && mixingRule <= 2 && cubicBipType >= 0 && cubicBipType <= 2;
            error = known ? 0 : InvalidArgument;
            if (known) Models = new[] { fluid, solid, hydrate, hydrateStructure, transport, mixingRule, cubicBipType };
        }

        /// <summary>Reads integer parameter attribute (5, the ideal-gas model) of the component at feed position component.</summary>
        public static void tf_get_component_parameter_c(ref int attribute, ref int component, ref int value, ref int status)
        {
            status = component < 1 || component > State.Feed.Count ? UnknownComponent : attribute != 5 ? UnknownAttribute : 0;
            value = status == 0 ? State.Feed[component - 1].Parameters[attribute] : 0;
        }

        /// <summary>Reads flag attribute (1-3, hydrate cages) of the component at feed position component: 1 set, 0 not.</summary>
        public static void tf_get_component_flag_c(ref int attribute, ref int component, ref int value, ref int status)
        {
            status = component < 1 || component > State.Feed.Count ? UnknownComponent : attribute < 1 || attribute > 3 ? UnknownAttribute : 0;
            if (status != 0) { value = 0; return; }
            var feedComponent = State.Feed[component - 1];
            value = flags.TryGetValue(feedComponent, out var set) && set.TryGetValue(attribute, out int stored)
                ? stored : feedComponent.HydrateFormer ? 1 : 0;
        }

        /// <summary>Sets flag attribute (1-3, hydrate cages) of the component at feed position component to 0 or 1.</summary>
        public static void tf_set_component_flag_c(ref int attribute, ref int component, ref int value, ref int status)
        {
            status = component < 1 || component > State.Feed.Count ? UnknownComponent : attribute < 1 || attribute > 3 ? UnknownAttribute
                : value != 0 && value != 1 ? InvalidArgument : 0;
            if (status == 0) flags.GetOrCreateValue(State.Feed[component - 1])[attribute] = value;
        }

        /// <summary>
        /// Reads binary interaction vector id of the current feed in the layout
        /// tf_set_binary_property_vector_c takes: maxRows values for each of the rows pairs of the
        /// columns feed components.
        /// </summary>
        public static void tf_get_binary_property_vector_c(ref int id, ref int maxRows, ref int rows, ref int columns,
            double[] values, ref int error)
        {
            error = 0;
            int pairs = State.Feed.Count * (State.Feed.Count - 1) / 2;
            if (columns != State.Feed.Count || rows != pairs) { error = InvalidFeed; return; }
            if (id < 1 || id > 10 || maxRows < 1 || values.Length < rows * maxRows) { error = InvalidArgument; return; }
            for (int i = 0; i < rows * maxRows; i++)
                values[i] = State.BinaryVectors.TryGetValue(id, out var vector) && i < vector.Length ? vector[i] : id == 10 ? 1 : 0;
        }
    }
}
