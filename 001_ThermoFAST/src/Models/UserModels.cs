/*
 * The user's model selection: fluid, solid, hydrate model and structure, transport, mixing rule
 * and cubic BIP type, the automatic-selection switch and the "use legacy code" switch. With
 * automatic selection on, the models are chosen from the mixture's components each time they are
 * sent to the native DLL: an associating component (water, an alcohol or a glycol) takes CPA,
 * hydrogen the quantum-corrected cubic, anything else Peng-Robinson; the hydrate model is Zhu's,
 * whose cage parameters the component properties window edits. A manual choice the DLL refuses
 * falls back to automatic selection. Save writes the selection as JSON, Load reads it back.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text.Json;
using ThermoFAST.Dll;
using ThermoFAST.PureFluid;
using Component = ThermoFAST.PureFluid.Component;

namespace ThermoFAST.Models
{
    /// <summary>
    /// The models the calculations use, as the Models tab selects them.
    /// </summary>
    public class UserModels : INotifyPropertyChanged
    {
        private readonly TFCalculator calculator;
        private bool automaticModelSelection = true;
        private bool useLegacyVB;
        private FluidModel fluidModel = FluidModel.PengRobinson78;
        private SolidModel solidModel = SolidModel.Classical;
        private HydrateModel hydrateModel = HydrateModel.Zhu;
        private HydrateType hydrateType = HydrateType.Automatic;
        private TransportModel transportModel = TransportModel.ExtendedCorrespondingStates;
        private MixingRuleModel mixingRuleModel = MixingRuleModel.Standard;
        private CubicBipType cubicBipType = CubicBipType.Automatic;

        public event PropertyChangedEventHandler PropertyChanged;

        public UserModels(TFCalculator calculator)
        {
            this.calculator = calculator;
        }

        /// <summary>Whether the models are chosen from the components.</summary>
        public bool AutomaticModelSelection { get => automaticModelSelection; set => Set(ref automaticModelSelection, value); }

        /// <summary>Whether the flash runs through the VB library's original algorithms.</summary>
        public bool UseLegacyVB { get => useLegacyVB; set => Set(ref useLegacyVB, value); }

        public FluidModel FluidModel { get => fluidModel; set => Set(ref fluidModel, value); }

        public SolidModel SolidModel { get => solidModel; set => Set(ref solidModel, value); }

        public HydrateModel HydrateModel { get => hydrateModel; set => Set(ref hydrateModel, value); }

        public HydrateType HydrateType { get => hydrateType; set => Set(ref hydrateType, value); }

        public TransportModel TransportModel { get => transportModel; set => Set(ref transportModel, value); }

        public MixingRuleModel MixingRuleModel { get => mixingRuleModel; set => Set(ref mixingRuleModel, value); }

        public CubicBipType CubicBipType { get => cubicBipType; set => Set(ref cubicBipType, value); }

        /// <summary>
        /// Chooses the models for the given components (see the file header).
        /// </summary>
        public void SelectAutomatically(IEnumerable<Component> components)
        {
            var list = components.ToList();
            bool associating = list.Any(c => c.IsWater) || list.Any(c => c.Name is "Methanol" or "Ethanol" or "Ethylene Glycol");
            FluidModel = associating ? FluidModel.CpaPengRobinson
                : list.Any(c => c.IsHydrogen) ? FluidModel.QuantumCorrectedPengRobinson : FluidModel.PengRobinson78;
            SolidModel = SolidModel.Classical;
            HydrateModel = HydrateModel.Zhu;
            HydrateType = HydrateType.Automatic;
            TransportModel = TransportModel.ExtendedCorrespondingStates;
            MixingRuleModel = MixingRuleModel.Standard;
            CubicBipType = CubicBipType.Automatic;
        }

        /// <summary>
        /// Takes over another selection (its automatic switch included).
        /// </summary>
        public void CopyFrom(UserModels other)
        {
            AutomaticModelSelection = other.AutomaticModelSelection;
            UseLegacyVB = other.UseLegacyVB;
            FluidModel = other.FluidModel;
            SolidModel = other.SolidModel;
            HydrateModel = other.HydrateModel;
            HydrateType = other.HydrateType;
            TransportModel = other.TransportModel;
            MixingRuleModel = other.MixingRuleModel;
            CubicBipType = other.CubicBipType;
        }

        /// <summary>
        /// Sends the models to the native DLL for the loaded feed, choosing them first when
        /// automatic selection is on. A manual choice the DLL refuses switches automatic selection
        /// on and is replaced; with warn, the user is told. False (with a message) when the DLL
        /// refuses the automatic choice too.
        /// </summary>
        public bool TrySetDllModels(bool warn)
        {
            if (AutomaticModelSelection)
                SelectAutomatically(calculator.UserMixture.Items.Select(c => c.FluidComponent));
            int error = Send();
            if (error != 0 && !AutomaticModelSelection)
            {
                if (warn) calculator.Messages.Enqueue(new Message.DllModelError());
                AutomaticModelSelection = true;
                SelectAutomatically(calculator.UserMixture.Items.Select(c => c.FluidComponent));
                error = Send();
            }
            if (error == 0) return true;
            calculator.Messages.Enqueue(new Message.DllError(error));
            return false;
        }

        private int Send()
        {
            int fluid = FluidModel.Id, solid = SolidModel.Id, hydrate = HydrateModel.Id, structure = HydrateType.Id;
            int transport = TransportModel.Id, mixingRule = MixingRuleModel.Id, bipType = CubicBipType.Id, error = 0;
            Subroutine.tf_set_models_c(ref fluid, ref solid, ref hydrate, ref structure, ref transport, ref mixingRule, ref bipType, ref error);
            return error;
        }

        /// <summary>
        /// Writes the selection to a JSON file, models by name.
        /// </summary>
        public void Save(string fileName)
        {
            var values = new Dictionary<string, object>
            {
                ["automaticModelSelection"] = AutomaticModelSelection,
                ["useLegacyVB"] = UseLegacyVB,
                ["fluidModel"] = FluidModel.Name,
                ["solidModel"] = SolidModel.Name,
                ["hydrateModel"] = HydrateModel.Name,
                ["hydrateType"] = HydrateType.Name,
                ["transportModel"] = TransportModel.Name,
                ["cubicBipType"] = CubicBipType.Name
            };
            File.WriteAllText(fileName, JsonSerializer.Serialize(values, new JsonSerializerOptions { WriteIndented = true }));
        }

        /// <summary>
        /// Reads a selection written by Save; names no longer known keep the current model.
        /// </summary>
        public void Load(string fileName)
        {
            using var document = JsonDocument.Parse(File.ReadAllText(fileName));
            var root = document.RootElement;
            string Text(string name) => root.TryGetProperty(name, out var value) ? value.GetString() : null;
            if (root.TryGetProperty("automaticModelSelection", out var automatic)) AutomaticModelSelection = automatic.GetBoolean();
            if (root.TryGetProperty("useLegacyVB", out var legacy)) UseLegacyVB = legacy.GetBoolean();
            FluidModel = FluidModel.FromName(Text("fluidModel")) ?? FluidModel;
            SolidModel = SolidModel.FromName(Text("solidModel")) ?? SolidModel;
            HydrateModel = HydrateModel.FromName(Text("hydrateModel")) ?? HydrateModel;
            HydrateType = HydrateType.FromName(Text("hydrateType")) ?? HydrateType;
            TransportModel = TransportModel.FromName(Text("transportModel")) ?? TransportModel;
            CubicBipType = CubicBipType.FromName(Text("cubicBipType")) ?? CubicBipType;
        }

        private void Set<T>(ref T field, T value, [CallerMemberName] string name = null)
        {
            if (EqualityComparer<T>.Default.Equals(field, value)) return;
            field = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }
}
