/*
 * The model choices the Models tab, the tuning view and the BIP editors offer: fluid (equation of
 * state), solid, hydrate model and structure, mixing rule, transport and cubic BIP type. Each is a
 * small descriptor class with a fixed list of instances (Items) shown by name in combo boxes. The
 * integer Id is the value of the matching ThermoFAST.Enum member, which is what the native DLL
 * receives.
 */
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.Models
{
    /// <summary>
    /// A named model option with its DLL id and a description for the info buttons.
    /// </summary>
    public abstract class ModelOption
    {
        /// <summary>The value passed to the native DLL (the ThermoFAST.Enum member's value).</summary>
        public int Id { get; }

        /// <summary>The name shown in lists.</summary>
        public string Name { get; }

        /// <summary>The text of the info button.</summary>
        public string Description { get; }

        protected ModelOption(int id, string name, string description)
        {
            Id = id;
            Name = name;
            Description = description;
        }

        public override string ToString() => Name;
    }

    /// <summary>
    /// A fluid model (equation of state) of a given family.
    /// </summary>
    public sealed class FluidModel : ModelOption
    {
        /// <summary>The model family, which picks the BIP editor.</summary>
        public Enum.FluidModelType Type { get; }

        private FluidModel(Enum.FluidModel id, Enum.FluidModelType type, string name, string description)
            : base((int)id, name, description)
        {
            Type = type;
        }

        public static FluidModel PengRobinson76 { get; } = new FluidModel(Enum.FluidModel.Pr76, Enum.FluidModelType.Cubic,
            "Peng-Robinson (1976)", "Cubic equation of state of Peng and Robinson with the original alpha function.");
        public static FluidModel PengRobinson78 { get; } = new FluidModel(Enum.FluidModel.Pr78, Enum.FluidModelType.Cubic,
            "Peng-Robinson (1978)", "Cubic equation of state of Peng and Robinson with the 1978 alpha function for heavy components.");
        public static FluidModel SoaveRedlichKwong { get; } = new FluidModel(Enum.FluidModel.Srk, Enum.FluidModelType.Cubic,
            "Soave-Redlich-Kwong", "Cubic equation of state of Soave, Redlich and Kwong.");
        public static FluidModel VanDerWaals { get; } = new FluidModel(Enum.FluidModel.Vdw, Enum.FluidModelType.Cubic,
            "van der Waals", "The cubic equation of state of van der Waals.");
        public static FluidModel QuantumCorrectedPengRobinson { get; } = new FluidModel(Enum.FluidModel.QcPr, Enum.FluidModelType.Qcc,
            "Quantum-Corrected Peng-Robinson", "Peng-Robinson with quantum-corrected critical constants, for hydrogen and helium mixtures.");
        public static FluidModel CpaPengRobinson { get; } = new FluidModel(Enum.FluidModel.CpaPr, Enum.FluidModelType.Cpa,
            "CPA Peng-Robinson", "Cubic-Plus-Association: Peng-Robinson with a Wertheim association term, for water, alcohols and glycols.");
        public static FluidModel CpaSoaveRedlichKwong { get; } = new FluidModel(Enum.FluidModel.CpaSrk, Enum.FluidModelType.Cpa,
            "CPA Soave-Redlich-Kwong", "Cubic-Plus-Association: Soave-Redlich-Kwong with a Wertheim association term.");
        public static FluidModel Gerg2008 { get; } = new FluidModel(Enum.FluidModel.Gerg, Enum.FluidModelType.Hlm,
            "GERG-2008", "Multiparameter Helmholtz energy model for natural gases and related mixtures.");
        public static FluidModel EosCg { get; } = new FluidModel(Enum.FluidModel.EosCg, Enum.FluidModelType.Hlm,
            "EOS-CG", "Multiparameter Helmholtz energy model for humid gases and CCS mixtures.");
        public static FluidModel Reference { get; } = new FluidModel(Enum.FluidModel.Ref, Enum.FluidModelType.Hlm,
            "Reference Equations", "Reference Helmholtz energy equations of the pure fluids with Helmholtz mixing.");

        /// <summary>Every fluid model, in list order.</summary>
        public static IReadOnlyList<FluidModel> Items { get; } = new[] { PengRobinson76, PengRobinson78, SoaveRedlichKwong,
            VanDerWaals, QuantumCorrectedPengRobinson, CpaPengRobinson, CpaSoaveRedlichKwong, Gerg2008, EosCg, Reference };

        /// <summary>The cubic models, offered where only a cubic model will do (tuning).</summary>
        public static IReadOnlyList<FluidModel> CubicModels { get; } = Items.Where(m => m.Type == Enum.FluidModelType.Cubic).ToArray();

        /// <summary>The model with the given name, or null.</summary>
        public static FluidModel FromName(string name) => Items.FirstOrDefault(m => m.Name == name);
    }

    /// <summary>
    /// A solid-phase model.
    /// </summary>
    public sealed class SolidModel : ModelOption
    {
        private SolidModel(Enum.SolidModel id, string name, string description) : base((int)id, name, description) { }

        public static SolidModel Classical { get; } = new SolidModel(Enum.SolidModel.Classical, "Classical",
            "Pure solid fugacity from the triple point, enthalpy of fusion and solid-solid transitions.");
        public static SolidModel Helmholtz { get; } = new SolidModel(Enum.SolidModel.Helmholtz, "Helmholtz",
            "Solid phase described by a Helmholtz energy model where one exists for the component.");
        public static SolidModel Poynting { get; } = new SolidModel(Enum.SolidModel.Poynting, "Poynting",
            "Classical solid fugacity with a Poynting correction for the solid volume.");

        public static IReadOnlyList<SolidModel> Items { get; } = new[] { Classical, Helmholtz, Poynting };

        public static SolidModel FromName(string name) => Items.FirstOrDefault(m => m.Name == name);
    }

    /// <summary>
    /// A gas-hydrate model.
    /// </summary>
    public sealed class HydrateModel : ModelOption
    {
        private HydrateModel(Enum.HydrateModel id, string name, string description) : base((int)id, name, description) { }

        public static HydrateModel Kontogeorgis { get; } = new HydrateModel(Enum.HydrateModel.Kontogeorgis, "Kontogeorgis",
            "van der Waals-Platteeuw hydrate model with Kihara cell potentials, paired with CPA.");
        public static HydrateModel Kumari { get; } = new HydrateModel(Enum.HydrateModel.Kumari, "Kumari",
            "van der Waals-Platteeuw hydrate model with refitted reference properties.");
        public static HydrateModel Hielscher { get; } = new HydrateModel(Enum.HydrateModel.Hielscher, "Hielscher",
            "van der Waals-Platteeuw hydrate model with a Gibbs energy equation for the empty lattice.");
        public static HydrateModel Mahabadian { get; } = new HydrateModel(Enum.HydrateModel.Mahabadian, "Mahabadian",
            "van der Waals-Platteeuw hydrate model with Langmuir constants fitted per cage.");
        public static HydrateModel Zhu { get; } = new HydrateModel(Enum.HydrateModel.Zhu, "Zhu",
            "van der Waals-Platteeuw hydrate model with Langmuir constants per cage (editable per component).");

        public static IReadOnlyList<HydrateModel> Items { get; } = new[] { Kontogeorgis, Kumari, Hielscher, Mahabadian, Zhu };

        public static HydrateModel FromName(string name) => Items.FirstOrDefault(m => m.Name == name);
    }

    /// <summary>
    /// The hydrate structures a hydrate calculation searches for.
    /// </summary>
    public sealed class HydrateType : ModelOption
    {
        private HydrateType(Enum.HydrateFormationType id, string name) : base((int)id, name, "Denotes the hydrate structure to be searched for.") { }

        public static HydrateType Automatic { get; } = new HydrateType(Enum.HydrateFormationType.Auto, "Automatic");
        public static HydrateType SiOnly { get; } = new HydrateType(Enum.HydrateFormationType.SiOnly, "sI only");
        public static HydrateType SiiOnly { get; } = new HydrateType(Enum.HydrateFormationType.SiiOnly, "sII only");
        public static HydrateType SiAndSii { get; } = new HydrateType(Enum.HydrateFormationType.SiSii, "sI and sII");

        public static IReadOnlyList<HydrateType> Items { get; } = new[] { Automatic, SiOnly, SiiOnly, SiAndSii };

        public static HydrateType FromName(string name) => Items.FirstOrDefault(m => m.Name == name);
    }

    /// <summary>
    /// A transport-property (viscosity, thermal conductivity) model.
    /// </summary>
    public sealed class TransportModel : ModelOption
    {
        private TransportModel(Enum.TransportModel id, string name, string description) : base((int)id, name, description) { }

        public static TransportModel ResidualEntropyScaling { get; } = new TransportModel(Enum.TransportModel.Res,
            "Residual Entropy Scaling", "Viscosity and thermal conductivity scaled with the residual entropy of the fluid model.");
        public static TransportModel ExtendedCorrespondingStates { get; } = new TransportModel(Enum.TransportModel.Ecs,
            "Extended Corresponding States", "Viscosity and thermal conductivity mapped onto a reference fluid; uses the ECS binary parameters.");
        public static TransportModel Reference { get; } = new TransportModel(Enum.TransportModel.Ref,
            "Reference Correlations", "Reference correlations of the pure fluids, mixed by composition.");

        public static IReadOnlyList<TransportModel> Items { get; } = new[] { ResidualEntropyScaling, ExtendedCorrespondingStates, Reference };

        public static TransportModel FromName(string name) => Items.FirstOrDefault(m => m.Name == name);
    }

    /// <summary>
    /// A mixing rule for the cubic equations of state.
    /// </summary>
    public sealed class MixingRuleModel : ModelOption
    {
        private MixingRuleModel(int id, string name, string description) : base(id, name, description) { }

        public static MixingRuleModel Standard { get; } = new MixingRuleModel(1, "Standard van der Waals: BIP = (1 - k₁₂)",
            "Classical van der Waals Mixing Rule");
        public static MixingRuleModel CompositionDependent { get; } = new MixingRuleModel(2, "van der Waals with composition-dependent BIPs",
            "Modified Panagiotopolous-Reid Mixing Rule");

        public static IReadOnlyList<MixingRuleModel> Items { get; } = new[] { Standard, CompositionDependent };
    }

    /// <summary>
    /// Which cubic BIP table a calculation uses: the VLE table, the SFE table, or each where it
    /// belongs (Automatic).
    /// </summary>
    public sealed class CubicBipType : ModelOption
    {
        /// <summary>The short name shown in the combo box.</summary>
        public string ShortName { get; }

        private CubicBipType(Enum.CubicBipType id, string shortName, string description) : base((int)id, shortName, description)
        {
            ShortName = shortName;
        }

        public static CubicBipType Automatic { get; } = new CubicBipType(Enum.CubicBipType.Auto, "Automatic",
            "VLE parameters are used for fluid phase equilibria and SFE parameters for solid-fluid equilibria.");
        public static CubicBipType Vle { get; } = new CubicBipType(Enum.CubicBipType.Vle, "VLE",
            "The VLE parameters are used for every calculation.");
        public static CubicBipType Sfe { get; } = new CubicBipType(Enum.CubicBipType.Sfe, "SFE",
            "The SFE parameters are used for every calculation.");

        public static IReadOnlyList<CubicBipType> Items { get; } = new[] { Automatic, Vle, Sfe };

        public static CubicBipType FromName(string name) => Items.FirstOrDefault(m => m.Name == name);
    }
}
