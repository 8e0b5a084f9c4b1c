/*
 * Declares the option sets shared across the toolkit: model choices, kinds of binary interaction
 * parameters, flash specifications, phase types and hints, and the bases and units used in
 * calculations. The enumerations carry no logic of their own. Callers store, compare or cast them,
 * so the integer behind each member is what any persisted value or interop call sees. Some sets
 * reserve -1 for None and 0 for Auto. Others start at 1, so the default zero value of an unset
 * field matches no member at all.
 */
namespace ThermoFAST.Enum
{
    /// <summary>
    /// Specifies the association scheme used by the CPA fluid models.
    /// </summary>
    public enum AssocScheme
    {
        /// <summary>
        /// None is -1 and N1a is 1, which leaves 0 unnamed, so a field that was never set is
        /// neither None nor a scheme. The members after N1a count up by one, giving N2a 2 through
        /// N2ed 13.
        /// </summary>
        None = -1,
        N1a = 1,
        N2a,
        N2b,
        N2c,
        N3a,
        N3b,
        N4a,
        N4b,
        N4c,
        N4e,
        N1ea,
        N2ea,
        N2ed
    }

    /// <summary>
    /// This enumeration defines the possible values for attribute types.
    /// </summary>
    public enum AttributeType
    {
        /// <summary>
        /// Numbering starts at 1, so FlagMatrix is 10 and a zero value matches no member. The
        /// scalar kinds Property, Parameter and Flag reappear in the same order as Vector and then
        /// Matrix forms.
        /// </summary>
        Property = 1,
        Parameter,
        Flag,
        String,
        PropertyVector,
        ParameterVector,
        FlagVector,
        PropertyMatrix,
        ParameterMatrix,
        FlagMatrix
    }

    /// <summary>
    /// This enumeration defines the types of property basis in the flowsheet.
    /// </summary>
    public enum BasisType
    {
        /// <summary>
        /// Total takes the default value 0, so a basis that was never assigned reads as Total.
        /// Molar is 1 and Mass is 2, the same integers as QualityBasis.Molar and QualityBasis.Mass.
        /// </summary>
        Total,
        Molar,
        Mass
    }

    /// <summary>
    /// This enumeration defines the types of binary interaction parameters (BIPs).
    /// </summary>
    public enum BipType
    {
        /// <summary>
        /// The values run without gaps from CubicVle 1 to EcsTcndF 9. Every member after CubicVle
        /// takes its number from its position, so inserting or moving one renumbers everything
        /// below it.
        /// </summary>
        CubicVle = 1,
        CubicSfe,
        Cpa,
        QccK,
        QccL,
        /// <summary>
        /// EcsViscH is 6, EcsViscF 7, EcsTcndH 8 and EcsTcndF 9. The Ecs members give an H and an F
        /// entry for Visc first, then for Tcnd.
        /// </summary>
        EcsViscH, // keep these enums in this order 
        EcsViscF,
        EcsTcndH,
        EcsTcndF
    }

    /// <summary>
    /// This enumeration defines the available client options.
    /// </summary>
    public enum ClientType
    {
        /// <summary>
        /// Default is 0, the value an unset ClientType holds. Wolfram is 1 and CapeOpen is 2.
        /// </summary>
        Default,
        Wolfram,
        CapeOpen
    }

    /// <summary>
    /// Enumerator that defines the types of components used in the flowsheet.
    /// </summary>
    public enum ComponentType
    {
        /// <summary>
        /// Numbering starts at 1, giving PureFluid 1, Electrolyte 2 and Ion 3, so 0 is not a
        /// component type.
        /// </summary>
        PureFluid = 1,
        Electrolyte,
        Ion
    }

    /// <summary>
    /// This enumeration defines the types of binary interaction parameters (BIPs).
    /// </summary>
    public enum CubicBipType
    {
        /// <summary>
        /// Auto is the default 0. Vle is 1 and Sfe is 2, the same integers as BipType.CubicVle and
        /// BipType.CubicSfe, so a plain cast lines up for those two members while Auto has no
        /// BipType counterpart.
        /// </summary>
        Auto,
        Vle,
        Sfe
    }

    /// <summary>
    /// This enumeration defines the types of electrolyte concentration units.
    /// </summary>
    public enum ElectrolyteConcentrationUnit
    {
        /// <summary>
        /// WeightPercent 1, LegacyMolality 2, Molality 3; a zero value matches no unit.
        /// </summary>
        WeightPercent = 1,
        LegacyMolality,
        Molality
    }

    /// <summary>
    /// Enumeration of computational approaches, i.e., phase split schemes, at specified experimental conditions.
    /// </summary>
    public enum FlashType
    {
        /// <summary>
        /// Pt is 1 and each following member adds one, up to Tq at 11; no member has the value 0.
        /// </summary>
        Pt = 1,
        BblT,
        DewT,
        BblP,
        DewP,
        Ph,
        Td,
        Ps,
        Ud,
        Pq,
        Tq
    }

    /// <summary>
    /// Enumerator representing the fluid model used in the flowsheet.
    /// </summary>
    public enum FluidModel
    {
        /// <summary>
        /// The values are explicit and leave gaps, for example nothing between 1 and 10 or between
        /// 24 and 28. Code therefore cannot treat them as consecutive or loop over a range. Only
        /// Auto sits at the default 0.
        /// </summary>
        Auto = 0,
        Ref = 1,
        Gerg = 10,
        EosLng = 11,
        H2Gerg = 12,
        H2Ref = 13,
        EosCg = 14,
        EosCg2021 = 15,
        GergFast = 19,
        Pr78 = 20,
        Srk = 21,
        QcPr = 22,
        Yfr = 23,
        Ptv = 24,
        Vdw = 28,
        Pr76 = 29,
        CpaPr = 30,
        CpaSrk = 31
    }

    /// <summary>
    /// This enumeration defines the types of fluid models within ThermoFAST.
    /// </summary>
    public enum FluidModelType
    {
        /// <summary>
        /// None is the default 0, followed by Cubic 1, Qcc 2, Cpa 3 and Hlm 4.
        /// </summary>
        None = 0,
        Cubic,
        Qcc,
        Cpa,
        Hlm
    }

    /// <summary>
    /// Enumerator that defines the types of hydrate formation regions used in the phase equilibria calculations.
    /// </summary>
    public enum HydrateFormationType
    {
        /// <summary>
        /// None is -1, so Auto becomes 0 and is the default. SiOnly is 1, SiiOnly 2 and SiSii 3.
        /// </summary>
        None = -1,
        Auto,
        SiOnly,
        SiiOnly,
        SiSii
    }

    /// <summary>
    /// Enumerator that defines the types of hydrate models used in the phase equilibria calculations.
    /// </summary>
    public enum HydrateModel
    {
        /// <summary>
        /// Auto is the default 0, and the named models follow from Kontogeorgis 1 to Zhu 5.
        /// </summary>
        Auto,
        Kontogeorgis,
        Kumari,
        Hielscher,
        Mahabadian,
        Zhu
    }

    /// <summary>
    /// Enumerator representing the types of hydrate structures used in the model.
    /// </summary>
    public enum HydrateStructure
    {
        /// <summary>
        /// Si 1, Sii 2, Sh 3; zero is not a structure.
        /// </summary>
        Si = 1,
        Sii,
        Sh
    }

    /// <summary>
    /// Enumerator that defines the types of phase hint used in the calculations.
    /// </summary>
    public enum PhaseHint
    {
        /// <summary>
        /// Auto is the default 0. Vapour is 1 and Liquid is 2, and the OrNearest variants come
        /// after them as 3 and 4.
        /// </summary>
        Auto,
        Vapour,
        Liquid,
        VapourOrNearestMax,
        LiquidOrNearestMin
    }

    /// <summary>
    /// This enumeration defines the phase types within ThermoFAST.
    /// </summary>
    public enum PhaseType
    {
        /// <summary>
        /// Liquid is 1 through SupercriticalFluid 5, so an unset value of 0 matches no phase.
        /// </summary>
        Liquid = 1,
        Vapour,
        Solid,
        Hydrate,
        SupercriticalFluid,
        /// <summary>A hydrate or ice phase, the solid water phases a hydrate calculation reports.</summary>
        HydrateAndIce
    }

    /// <summary>
    /// Polarization model
    /// </summary>
    public enum PolarizationModel
    {
        /// <summary>
        /// Both None (-1) and Auto (0) are named, so an unassigned value is Auto rather than None.
        /// HarveyLemmon is 1, SellnerH2 2 and NobleGas 3.
        /// </summary>
        None = -1,
        Auto = 0,
        HarveyLemmon,
        SellnerH2,
        NobleGas
    }

    /// <summary>
    /// This enumeration defines the methods for pseudo‑component carbon number mapping.
    /// </summary>
    public enum PseudoCarbonMethod
    {
        /// <summary>
        /// Attalla et al. (1987), distillate boiling ranges.
        /// </summary>
        AttallaBoilingRanges = 1,

        /// <summary>
        /// Standard paraffinic base correlation.
        /// </summary>
        ScnCorrelation = 2
    }

    /// <summary>
    /// Enumeration that defines the types of paraffin, naphthene, or aromatic family of a pseudo-component.
    /// </summary>
    public enum PseudoMwFamily
    {
        /// <summary>
        /// NParaffin 1, Naphthene 2, Aromatic 3, GeneralizedScn 4; 0 is unnamed.
        /// </summary>
        NParaffin = 1,
        Naphthene,
        Aromatic,
        GeneralizedScn
    }

    /// <summary>
    /// This enumeration defines the options for pseudo‑component PIN estimation.
    /// </summary>
    public enum PseudoPinaMethod
    {
        /// <summary>
        /// Attalla et al. (1987), lean or unhydrated composition.
        /// </summary>
        AttallaLean = 1,

        /// <summary>
        /// Attalla et al. (1987), rich or hydrated composition.
        /// </summary>
        AttallaRich = 2,

        /// <summary>
        /// Attalla et al. (1987), average lean/rich composition.
        /// </summary>
        AttallaAverage = 3,

        /// <summary>
        /// Riazi-Daubert.
        /// </summary>
        RiaziDaubert = 4
    }

    /// <summary>
    /// Enumeration that defines the methods for pseudo-component property estimation.
    /// </summary>
    public enum PseudoPropertyMethod
    {
        /// <summary>
        /// Pedersen, Riazi, Yarborough, Eyring, Goossens.
        /// </summary>
        MwDensity = 1,

        /// <summary>
        /// Kesler-Lee (1976) for petroleum fractions and Gharagheizi et al. (2013) for density.
        /// </summary>
        KeslerLee = 2,

        /// <summary>
        /// Legacy MOBS2.
        /// </summary>
        LegacyInput3 = 3,

        /// <summary>
        /// MOBS 2, Silva 2022.
        /// </summary>
        MwOnly = 4,

        /// <summary>
        /// Carbon number (MW) for liquid/solid.
        /// </summary>
        CarbonNumber = 5,

        /// <summary>
        /// n‑Alkane (Methane Kodama) with Carbon (MW).
        /// </summary>
        NAlkane = 6,

        /// <summary>
        /// Attalla et al. (1987), PIN correlation lean.
        /// </summary>
        AttallaLean = 7,

        /// <summary>
        /// Attalla et al. (1987), PIN correlation rich.
        /// </summary>
        AttallaRich = 8,

        /// <summary>
        /// Attalla et al. (1987), PIN correlation average.
        /// </summary>
        AttallaAverage = 9,

        /// <summary>
        /// Won (1987), modified.
        /// </summary>
        WonModified = 10,

        /// <summary>
        /// Won (1987).
        /// </summary>
        Won = 11,

        /// <summary>
        /// Non-n‑paraffins (Silva 2022).
        /// </summary>
        NonNParaffin = 12,

        /// <summary>
        /// PIN (Silva et al. 2020).
        /// </summary>
        PinaSolid = 13,

        /// <summary>
        /// n‑Alkane (Methane Kodama) with PIN (Silva et al. 2020).
        /// </summary>
        NAlkaneSolid = 14,

        /// <summary>
        /// API estimation.
        /// </summary>
        PinaApi = 20,

        /// <summary>
        /// PIN equals MW.
        /// </summary>
        PinaEquals = 21
    }

    /// <summary>
    /// Enumeration that defines the methods for refractive index estimation of pseudo-components.
    /// </summary>
    public enum PseudoRefractiveMethod
    {
        /// <summary>
        /// LightFraction is 1 and HeavyFraction is 2.
        /// </summary>
        LightFraction = 1,
        HeavyFraction
    }

    /// <summary>
    /// This enumeration defines the types of flashing (phase-split) quality calculations in the flowsheet.
    /// </summary>
    public enum QualityBasis
    {
        /// <summary>
        /// Molar is 1 and Mass is 2, so the default 0 is neither basis.
        /// </summary>
        Molar = 1,
        Mass
    }

    /// <summary>
    /// This enumeration defines the solid phase models.
    /// </summary>
    public enum SolidModel
    {
        /// <summary>
        /// Auto is the default 0, then Classical 1, Helmholtz 2 and Poynting 3.
        /// </summary>
        Auto = 0,
        Classical,
        Helmholtz,
        Poynting
    }

    /// <summary>
    /// This enumeration defines the types of transport property models.
    /// </summary>
    public enum TransportModel
    {
        /// <summary>
        /// Uses the same layout as PolarizationModel: None is -1, Auto is the default 0, then Res
        /// 1, Ecs 2 and Ref 3.
        /// </summary>
        None = -1,
        Auto,
        Res,
        Ecs,
        Ref
    }
}
