Imports ThermoFAST_Library_VB.CalculationData.CalculationParameters
Imports ThermoFAST_Library_VB.CalculationData
Imports ThermoFAST_Library_VB.PhysicalUnits
Imports ThermoFAST_Library_VB.UtilityFunctions
Imports System.Math


''' <summary>
''' Describes the selectable thermodynamic models and evaluates a generic three-parameter cubic
''' equation of state for a mixture. Every model and mixing rule registers itself in shared Id and
''' Name lookups when the module's fields are initialised, and UpdateEOSModelSet assembles the list
''' offered to users from those fields. CubicEOS does the computing: it asks the selected
''' CubicEOSModel for per-component Omega constants and an alpha(Tr) factor, combines component
''' pairs through CubicEOS_MixingRule, and then either solves the compressibility cubic with
''' CompressibilityFinder (PT) or evaluates pressure explicitly (TV). Results depend on
''' params.SelectedModel_EOS and params.SelectedModel_MixingRule. CubicEOS also writes into z, into
''' params.SelectedAlgorithm_VLE and, through CompressibilityFinder, into params.Kill.
''' </summary>
Public Module EquationsOfState


#Region "Definitions of Enums"

    ''' <summary>
    ''' These values are passed to the EquationOfStateModel constructor and become keys of its Id
    ''' lookup, so each value may back at most one constructed model. The ranges 1–8, 21–26 and
    ''' 101–102 match the DLL, Cubic and Trend types of the module-level instances.
    ''' </summary>
    Public Enum EOSModelID
        DLL_Gerg2008 = 1
        DLL_PengRobinson = 2
        DLL_SoaveRedlichKwong = 3
        DLL_ThermoFASTCubic = 4
        DLL_Gerg2008Optimized = 5
        DLL_Gerg2008ImprovedDeparture = 6
        DLL_Gerg2008EosLng = 7
        DLL_Reference = 8
        Cubic_PengRobinson = 21
        Cubic_SoaveRedlichKwong = 22
        Cubic_PengRobinsonStryjekVera = 23
        Cubic_WilsonRedlichKwong = 24
        Cubic_RedlichKwong = 25
        Cubic_PatelRejaValderrama = 26
        Trend_Gerg2008Extended = 101
        Trend_Gerg2008Original = 102
    End Enum


    ''' <summary>
    ''' Only Cubic is tested in this file: CubicEOS uses its general analytic fugacity formula only
    ''' for models whose Type is Cubic.
    ''' </summary>
    Public Enum EOSModelType
        None
        Cubic
        Trend
        DLL
    End Enum

    ''' <summary>
    ''' CubicEOS uses its Peng–Robinson fugacity formulas only while this is not Numeric. It
    ''' switches params to Numeric itself when no analytic formula fits the selected model and rule.
    ''' </summary>
    Public Enum VLEAlgorithm

        Standard

        Numeric

    End Enum


    ''' <summary>
    ''' Chooses whether CubicEOS and CubicEOS_MixingRule read the _VLE or the _SLE
    ''' interaction-parameter tables on params.
    ''' </summary>
    Public Enum BIPType
        VLE
        SLE
    End Enum

    ''' <summary>
    ''' PT means pressure is given and the compressibility cubic is solved. TV means volume is given
    ''' and pressure is computed from it explicitly.
    ''' </summary>
    Public Enum EOSFlashType
        PT
        TV
    End Enum

    ''' <summary>
    ''' Specifies the phase.
    ''' </summary>
    Public Enum EOSPhaseType
        Liquid
        Vapour
        ''' <summary>
        ''' In PT mode CubicEOS maps Overall to Liquid (the smallest root) before calling
        ''' CompressibilityFinder, which itself gives every non-Liquid phase the largest root.
        ''' </summary>
        Overall
    End Enum

    ''' <summary>
    ''' Selects what CubicEOS returns: Pressure gives a Double (TV mode only), Density gives v,
    ''' EquilibriumCoefficients gives the per-component coefficients, Fugacity gives z·φ·p per
    ''' component, and MixtureFugacityCoefficient gives a single Double.
    ''' </summary>
    Public Enum EOSCalculationType
        Pressure
        Density
        EquilibriumCoefficients
        Fugacity
        MixtureFugacityCoefficient
    End Enum

#End Region


#Region "Definitions of Models"

    ''' <summary>
    ''' The constructor stores Id, Name and Type and registers the instance in two shared
    ''' dictionaries. Constructing a model whose Id or Name is already registered therefore throws
    ''' an ArgumentException from Dictionary.Add, and every instance stays reachable through FromID
    ''' and FromName.
    ''' </summary>
    Public Class EquationOfStateModel
        Private _Id As Integer
        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Private _Name As String
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Private _Type As EOSModelType
        Public Property Type() As EOSModelType
            Get
                Return _Type
            End Get
            Set(ByVal value As EOSModelType)
                _Type = value
            End Set
        End Property

        'Equations of state are compared by their Id
        Shared Operator =(ByVal model1 As EquationOfStateModel, ByVal model2 As EquationOfStateModel) As Boolean
            ' Both operands are dereferenced, so comparing with Nothing throws a
            ' NullReferenceException. CubicEOS relies on this operator when testing the selected
            ' model against EOS_PengRobinson.
            Return model1.Id = model2.Id
        End Operator
        Shared Operator <>(ByVal model1 As EquationOfStateModel, ByVal model2 As EquationOfStateModel) As Boolean
            Return Not model1.Id = model2.Id
        End Operator


        ''' <summary>
        ''' Incremented by every construction, subclasses included. Unlike in MixingRuleModel, it is
        ''' not used to assign Ids.
        ''' </summary>
        Public Shared Count As Integer = 0

        ''' <summary>
        ''' Shared by the base class and all subclasses, because every subclass constructor runs
        ''' through this class's constructor.
        ''' </summary>
        Private Shared ReadOnly IDLookup As Dictionary(Of Integer, EquationOfStateModel) =
        New Dictionary(Of Integer, EquationOfStateModel)

        Private Shared ReadOnly NameLookup As Dictionary(Of String, EquationOfStateModel) =
        New Dictionary(Of String, EquationOfStateModel)

        Public Sub New(_name As String, _type As EOSModelType, _id As Integer)
            Count += 1 ' This is to be used to cycle through to allow the user to pick their model 
            Me.Id = _id
            ' The Id is registered before Name is set. A duplicate Id fails before the name table
            ' is touched, while a duplicate Name fails after the Id entry has already been added.
            IDLookup.Add(Id, Me)
            Me.Name = _name
            NameLookup.Add(Name, Me)
            Me.Type = _type
        End Sub

        ''' <summary>
        ''' The dictionary indexer throws KeyNotFoundException for an unregistered ID, whereas
        ''' FromName returns Nothing for an unknown name.
        ''' </summary>
        Public Shared Function FromID(ID As Integer) As EquationOfStateModel
            Return IDLookup(ID)
        End Function

        Public Shared Function FromName(_name As String) As EquationOfStateModel
            If NameLookup.ContainsKey(_name) Then
                Return NameLookup(_name)
            Else
                Return Nothing
            End If
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

    ''' <summary>
    ''' CubicEOS turns these constants into a_i = OmegaA·(R·Tc)²/Pc, b_i = OmegaB·R·Tc/Pc and c_i =
    ''' OmegaC·R·Tc/Pc, with R = GasConstant.Value, and multiplies a_i by Alpha at Tr = T/Tc(i).
    ''' OmegaC = 0 gives a two-parameter equation. OmegaC = OmegaB turns the denominator
    ''' v(v+b)+c(v−b) into v²+2bv−b².
    ''' </summary>
    Public MustInherit Class CubicEOSModel
        Inherits EquationOfStateModel

        Public Sub New(_name As String, _id As Integer)
            MyBase.New(_name, EOSModelType.Cubic, _id)
        End Sub

        Public MustOverride Function Alpha(params As CalculationParameters, i As Integer, Tr As Double) As Double
        Public MustOverride Function OmegaA(ByRef params As CalculationParameters, i As Integer) As Double
        Public MustOverride Function OmegaB(ByRef params As CalculationParameters, i As Integer) As Double
        Public MustOverride Function OmegaC(ByRef params As CalculationParameters, i As Integer) As Double

    End Class

    ''' <summary>
    ''' Unlike EquationOfStateModel, the ID is not supplied but taken from the running Count, so IDs
    ''' follow construction order. If no other rule is built first, the five module-level rules get
    ''' IDs 1 to 5 in declaration order.
    ''' </summary>
    Public Class MixingRuleModel

        Public Shared Count As Integer = 0

        Private Shared ReadOnly IDLookup As Dictionary(Of Integer, MixingRuleModel) =
        New Dictionary(Of Integer, MixingRuleModel)


        Private Shared ReadOnly NameLookup As Dictionary(Of String, MixingRuleModel) =
        New Dictionary(Of String, MixingRuleModel)


        Private _ID As Integer
        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(value As Integer)
                _ID = value
            End Set
        End Property

        Private _Name As String
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property

        ''' <summary>
        ''' Here Type is free text (a short heading), not an EOSModelType.
        ''' </summary>
        Private _Type As String
        Public Property Type() As String
            Get
                Return _Type
            End Get
            Set(value As String)
                _Type = value
            End Set
        End Property

        ''' <summary>
        ''' Multi-line formula text for display only. CubicEOS never reads it, so editing it does
        ''' not change any result.
        ''' </summary>
        Private _Description As String
        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(value As String)
                _Description = value
            End Set
        End Property


        Public Shared Function FromID(ID As Integer) As MixingRuleModel
            If IDLookup.ContainsKey(ID) Then
                Return IDLookup(ID)
            Else
                Return Nothing
            End If
        End Function

        Public Shared Function FromName(_name As String) As MixingRuleModel
            If NameLookup.ContainsKey(_name) Then
                Return NameLookup(_name)
            Else
                Return Nothing
            End If
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function

        Shared Operator =(ByVal model1 As MixingRuleModel, ByVal model2 As MixingRuleModel) As Boolean
            Return model1.ID = model2.ID
        End Operator
        Shared Operator <>(ByVal model1 As MixingRuleModel, ByVal model2 As MixingRuleModel) As Boolean
            Return Not model1.ID = model2.ID
        End Operator

        ''' <summary>
        ''' Name must be unique, since NameLookup.Add throws on a duplicate. By that point Count has
        ''' already been incremented and the ID registered.
        ''' </summary>
        Public Sub New(_name As String, _type As String, _desc As String)
            ' This is to be used to cycle through to allow the user to pick their model
            Count += 1
            Me.ID = Count
            IDLookup.Add(ID, Me)
            Me.Name = _name
            NameLookup.Add(Name, Me)
            Me.Type = _type
            Me.Description = _desc
        End Sub

    End Class

#End Region

#Region "Peng Robinson"
    Public Class PengRobinsonModel
        Inherits CubicEOSModel

        Public Overrides Function OmegaA(ByRef params As CalculationParameters, i As Integer) As Double
            Return 0.4572355289213822
        End Function
        Public Overrides Function OmegaB(ByRef params As CalculationParameters, i As Integer) As Double
            Return 0.07779607390388846
        End Function

        ''' <summary>
        ''' Equal to OmegaB, so c_i = b_i and the CubicEOS denominator v(v+b)+c(v−b) becomes
        ''' v²+2bv−b².
        ''' </summary>
        Public Overrides Function OmegaC(ByRef params As CalculationParameters, i As Integer) As Double
            Return 0.07779607390388846
        End Function

        ''' <summary>
        ''' m is a quadratic in params.w(i), and alpha is exactly 1 at Tr = 1 for any w. For
        ''' example, w = 0 and Tr = 0.81 give m = 0.37464, √Tr = 0.9 and alpha = 1.037464² ≈ 1.0763.
        ''' </summary>
        Public Overrides Function Alpha(params As CalculationParameters, i As Integer, Tr As Double) As Double
            Dim w = params.w(i)
            Dim m = 0.37464 + 1.54226 * w - 0.26992 * w ^ 2
            Return (1 + m * (1 - Sqrt(Tr))) ^ 2
        End Function

        Public Sub New()
            MyBase.New("Peng Robinson (1976)", EOSModelID.Cubic_PengRobinson)
        End Sub
    End Class
#End Region

#Region "Redlich Kwong"
    Public Class RedlichKwongModel
        Inherits CubicEOSModel

        ''' <summary>
        ''' Independent of w. For example, Tr = 0.25 gives 1/0.5 = 2.
        ''' </summary>
        Public Overrides Function Alpha(params As CalculationParameters, i As Integer, Tr As Double) As Double
            Return 1 / Sqrt(Tr)
        End Function
        Public Overrides Function OmegaA(ByRef params As CalculationParameters, i As Integer) As Double
            ' SRK 0.42748022 PR 0.457235529
            Return 0.4274802335403414
        End Function
        Public Overrides Function OmegaB(ByRef params As CalculationParameters, i As Integer) As Double
            ' SRK 0.08664034996 PR 0.0777960739
            Return 0.08664034996495772
        End Function
        ''' <summary>
        ''' Zero, so every c term vanishes and the denominator reduces to v(v+b).
        ''' </summary>
        Public Overrides Function OmegaC(ByRef params As CalculationParameters, i As Integer) As Double
            Return 0
        End Function

        Public Sub New()
            MyBase.New("Redlich Kwong (1949)", EOSModelID.Cubic_RedlichKwong)
        End Sub
    End Class
#End Region

#Region "Peng Robinson Stryjek Vera Model"
    Public Class PengRobinsonStryjekVeraModel
        Inherits CubicEOSModel
        ''' <summary>
        ''' k1 is taken from PRSV_Kappa1 only when Tr ≤ 0.7; above that k = k0. Because the k1 term
        ''' carries (0.7 − Tr), it is zero at Tr = 0.7 anyway, so k is continuous across the switch.
        ''' For example, w = 0, Tr = 0.49 and k1 = 0.1 give k = 0.378893 + 0.1·1.7·0.21 = 0.414593
        ''' and alpha ≈ 1.2642.
        ''' </summary>
        Public Overrides Function Alpha(params As CalculationParameters, i As Integer, Tr As Double) As Double
            Dim w = params.w(i)
            Dim k0 = 0.378893 + 1.4897153 * w - 0.17131848 * w ^ 2 + 0.0196554 * w ^ 3
            Dim k1 = If(Tr > 0.7, 0, params.PRSV_Kappa1(i))
            Dim k = k0 + k1 * (1 + Sqrt(Tr)) * (0.7 - Tr)
            Return (1 + k * (1 - Sqrt(Tr))) ^ 2
        End Function
        Public Overrides Function OmegaA(ByRef params As CalculationParameters, i As Integer) As Double
            Return 0.4572355289213822
        End Function
        Public Overrides Function OmegaB(ByRef params As CalculationParameters, i As Integer) As Double
            Return 0.07779607390388846
        End Function
        Public Overrides Function OmegaC(ByRef params As CalculationParameters, i As Integer) As Double
            Return 0.07779607390388846
        End Function
        Public Sub New()
            MyBase.New("Peng Robinson Stryjek Vera (1986)", EOSModelID.Cubic_PengRobinsonStryjekVera)
        End Sub
    End Class
#End Region

#Region "SRK"
    Public Class SoaveRedlichKwongModel
        Inherits CubicEOSModel

        ''' <summary>
        ''' Same form as Peng–Robinson, with a different quadratic for m. For example, w = 0 and Tr
        ''' = 0.81 give m = 0.48508 and alpha = 1.048508² ≈ 1.0994.
        ''' </summary>
        Public Overrides Function Alpha(params As CalculationParameters, i As Integer, Tr As Double) As Double
            Dim w = params.w(i)
            Dim m = 0.48508 + 1.55171 * w - 0.15613 * w ^ 2
            Return (1 + m * (1 - Sqrt(Tr))) ^ 2
        End Function
        Public Overrides Function OmegaA(ByRef params As CalculationParameters, i As Integer) As Double
            ' SRK 0.42748022 PR 0.457235529
            Return 0.4274802335403414
        End Function
        Public Overrides Function OmegaB(ByRef params As CalculationParameters, i As Integer) As Double
            ' SRK 0.08664034996 PR 0.0777960739
            Return 0.08664034996495772
        End Function
        Public Overrides Function OmegaC(ByRef params As CalculationParameters, i As Integer) As Double
            Return 0
        End Function

        Public Sub New()
            MyBase.New("Soave Redlich Kwong (1972)", EOSModelID.Cubic_SoaveRedlichKwong)
        End Sub
    End Class
#End Region

#Region "Wilson Redlich Kwong Model"
Public Class WilsonRedlichKwongModel
    Inherits CubicEOSModel

        ''' <summary>
        ''' Algebraically this is Tr + Beta·(1 − Tr): linear in Tr, equal to 1 at Tr = 1, and
        ''' needing Tr ≠ 0 because of 1/Tr. For example, w = 0 and Tr = 0.5 give Beta = 1.57 and
        ''' alpha = 0.5 + 0.785 = 1.285.
        ''' </summary>
        Public Overrides Function Alpha(params As CalculationParameters, i As Integer, Tr As Double) As Double
            Dim w = params.w(i)
            Dim Beta = 1.57 + 1.62 * w
            Return Tr * (1 + Beta * ((1 / Tr) - 1))
        End Function
        Public Overrides Function OmegaA(ByRef params As CalculationParameters, i As Integer) As Double
            ' SRK 0.42748022 PR 0.457235529
            Return 0.4274802335403414
        End Function
        Public Overrides Function OmegaB(ByRef params As CalculationParameters, i As Integer) As Double
            ' SRK 0.08664034996 PR 0.0777960739
            Return 0.08664034996495772
        End Function
        Public Overrides Function OmegaC(ByRef params As CalculationParameters, i As Integer) As Double
            Return 0
        End Function

        Public Sub New()
            MyBase.New("Wilson Redlich Kwong (1964)", EOSModelID.Cubic_WilsonRedlichKwong)
        End Sub
    End Class
#End Region

#Region "Patel Teja Valderrama Model"
''' <summary>
''' All three Omegas depend linearly on params.Zc(i), so each component gets its own constants and a
''' nonzero c. For example, Zc = 0.3 gives OmegaA ≈ 0.43289, OmegaB ≈ 0.08467 and OmegaC ≈ 0.01641.
''' </summary>
Public Class PatelTejaValderramaModel
        Inherits CubicEOSModel
        Public Overrides Function OmegaA(ByRef params As CalculationParameters, i As Integer) As Double
            Return 0.66121 - 0.761057 * params.Zc(i)
        End Function
        Public Overrides Function OmegaB(ByRef params As CalculationParameters, i As Integer) As Double
            Return 0.02207 + 0.20868 * params.Zc(i)
        End Function
        Public Overrides Function OmegaC(ByRef params As CalculationParameters, i As Integer) As Double
            Return 0.57765 - 1.8708 * params.Zc(i)
        End Function

        ''' <summary>
        ''' F is a quadratic in the product w·Zc of the component. Alpha then takes the same (1 +
        ''' F(1 − √Tr))² form as Peng–Robinson.
        ''' </summary>
        Public Overrides Function Alpha(params As CalculationParameters, i As Integer, Tr As Double) As Double
            Dim wZc = params.w(i) * params.Zc(i)
            Dim F = 0.46283 + 3.5823 * wZc + 8.19417 * (wZc ^ 2)
            Return (1 + F * (1 - Sqrt(Tr))) ^ 2
        End Function

        Public Sub New()
            MyBase.New("Patel-Teja-Valderrama (1990)", EOSModelID.Cubic_PatelRejaValderrama)
        End Sub
    End Class
#End Region

#Region "Models"

    ''' <summary>
    ''' Module fields are initialised in declaration order, and each construction registers the
    ''' model in its class's lookups. Only the six CubicEOSModel instances can be handled by
    ''' CubicEOS.
    ''' </summary>
    Public EOS_TrendGERG2008Extended As EquationOfStateModel = New EquationOfStateModel("GERG-2008 Extended with EOS-CG (TREND 3.0)", EOSModelType.Trend,
                                                                                      EOSModelID.Trend_Gerg2008Extended)
    Public EOS_TrendGERG2008Original As EquationOfStateModel = New EquationOfStateModel("GERG-2008 Original (TREND 3.0)", EOSModelType.Trend,
                                                                                      EOSModelID.Trend_Gerg2008Original)

    Public EOS_ThermoFASTCubicDLL As EquationOfStateModel = New EquationOfStateModel("Peng Robinson (DLL)", EOSModelType.DLL,
                                                                                   EOSModelID.DLL_ThermoFASTCubic)
    Public EOS_ReferenceDLL As EquationOfStateModel = New EquationOfStateModel("Helmholtz EOS (DLL)", EOSModelType.DLL, EOSModelID.DLL_Reference)
    Public EOS_Gerg2008DLL As EquationOfStateModel = New EquationOfStateModel("GERG-2008 (DLL)", EOSModelType.DLL, EOSModelID.DLL_Gerg2008)

    Public EOS_PengRobinson As PengRobinsonModel = New PengRobinsonModel
    Public EOS_SoaveRedlichKwong As SoaveRedlichKwongModel = New SoaveRedlichKwongModel
    Public EOS_PengRobinsonStryjekVera As PengRobinsonStryjekVeraModel = New PengRobinsonStryjekVeraModel
    Public EOS_WilsonRedlichKwong As WilsonRedlichKwongModel = New WilsonRedlichKwongModel()
    Public EOS_RedlichKwong As RedlichKwongModel = New RedlichKwongModel
    Public EOS_PatelRejaValderrama As PatelTejaValderramaModel = New PatelTejaValderramaModel

    ''' <summary>
    ''' The order here is the order in which these models appear in EquationOfStateModels.
    ''' </summary>
    Public EOSSet_Cubics As EquationOfStateModel() = {EOS_PengRobinson, EOS_SoaveRedlichKwong, EOS_PengRobinsonStryjekVera,
                                                      EOS_WilsonRedlichKwong, EOS_RedlichKwong, EOS_PatelRejaValderrama}
    Public EOSSet_Trend3 As EquationOfStateModel() = {EOS_TrendGERG2008Extended, EOS_TrendGERG2008Original}
    Public EOSSet_ThermoFASTDLL As EquationOfStateModel() = {EOS_ThermoFASTCubicDLL, EOS_Gerg2008DLL, EOS_ReferenceDLL}

    ''' <summary>
    ''' Holds only the cubic models until UpdateEOSModelSet replaces it with a larger array.
    ''' </summary>
    Public EquationOfStateModels As EquationOfStateModel() = EOSSet_Cubics

    ''' <summary>
    ''' CubicEOS picks its fugacity formula partly from substrings of a rule's Name: "P " selects
    ''' the general cubic formula. This name contains "P " (in "BIP ="), and so does
    ''' MR_PressureDependent's (in "(P /"), so renaming a rule can change which formula is used.
    ''' </summary>
    Public MR_Standard As MixingRuleModel = New MixingRuleModel(
        "Standard van der Waals: BIP = (1 - k₁₂)",
        "Classical van der Waals Mixing Rule",
        "  a = ∑ ∑ z₁ z₂ * MR₁₂ * √(a₁ a₂)" & vbCrLf & vbCrLf &
        "  b = ∑ z₁ b₁" & vbCrLf & vbCrLf &
        "  where" & vbCrLf & vbCrLf &
        "      MR₁₂ = 1 - k₁₂" & vbCrLf & vbCrLf &
        "      z₁ and z₂ are the mole fractions of component 1 and 2" & vbCrLf & vbCrLf &
        "      a₁, a₂, b₁ and b₂ is a cubic EOS term for component 1 and 2" & vbCrLf & vbCrLf &
        "      k₁₂ is the binary interaction parameter (k₁₂ = k₂₁)" & vbCrLf & vbCrLf &
        "      a and b are both cubic EOS mixture terms, where only a is" & vbCrLf &
        "      affected by the Binary Interaction Parameters")

    ''' <summary>
    ''' Its name contains neither "P " nor "^ C". With EOS_PengRobinson and a non-Numeric algorithm,
    ''' CubicEOS therefore takes its second Peng–Robinson formula; with any other cubic model it
    ''' switches to Numeric.
    ''' </summary>
    Public MR_CompositionDependent As MixingRuleModel = New MixingRuleModel(
        "van der Waals with composition-dependent BIPs",
        "Modified Panagiotopolous-Reid Mixing Rule",
        "  a = ∑ ∑ z₁ z₂ * MR₁₂ * √(a₁ a₂)" & vbCrLf & vbCrLf &
        "  b = ∑ z₁ b₁" & vbCrLf & vbCrLf &
        "  where" & vbCrLf & vbCrLf &
        "      MR₁₂ = (1 - k₁₂) + (k₁₂ - k₂₁) * (z₁ / (z₁ + z₂)) ^ C₁₂" & vbCrLf & vbCrLf &
        "      k₁₂, k₂₁, C₁₂ are the Binary Interaction Parameters" & vbCrLf &
        "      z₁ and z₂ are the mole fractions of component 1 and 2" & vbCrLf & vbCrLf &
        "      a₁ and a₂ is a cubic EOS term for component 1 and 2" & vbCrLf & vbCrLf &
        "      a and b are both cubic EOS mixture terms, where only a is" & vbCrLf &
        "      affected by the Binary Interaction Parameters" & vbCrLf & vbCrLf &
        "Source: Zhu et al. 2007 [J. Chem. Eng. Data, 52, 463-467].")

    ''' <summary>
    ''' CubicEOS_MixingRule has no branch of its own for this rule; the rule is handled by that
    ''' function's final Else case.
    ''' </summary>
    Public MR_CompositionDependentSecondOrder As MixingRuleModel = New MixingRuleModel(
        "Composition Dependent (Second Order) MR₁₂ = (1 - k₁₂) + (k₁₂ - k₂₁) * (z₁ / (z₁ + z₂)) + (1 - C₁₂) * (z₁ / (z₁ + z₂)) ^ 2",
        "Modified Panagiotopolous-Reid Mixing Rule",
        "  a = ∑ ∑ z₁ z₂ * MR₁₂ * √(a₁ a₂)" & vbCrLf & vbCrLf &
        "  b = ∑ z₁ b₁" & vbCrLf & vbCrLf &
        "  where" & vbCrLf & vbCrLf &
        "      MR₁₂ = (1 - k₁₂) + (k₁₂ - k₂₁) * (z₁ / (z₁ + z₂)) + (1 - C₁₂) * (z₁ / (z₁ + z₂)) ^ 2" & vbCrLf & vbCrLf &
        "      k₁₂, k₂₁, C₁₂ are the Binary Interaction Parameters" & vbCrLf &
        "      By default C₁₂ = 1 if no tuning exists for the binary" & vbCrLf &
        "      z₁ and z₂ are the mole fractions of component 1 and 2" & vbCrLf & vbCrLf &
        "      a₁ and a₂ is a cubic EOS term for component 1 and 2" & vbCrLf & vbCrLf &
        "      a and b are both cubic EOS mixture terms, where only a is" & vbCrLf &
        "      affected by the Binary Interaction Parameters" & vbCrLf & vbCrLf &
        "Source: Zhu et al. 2007 [J. Chem. Eng. Data, 52, 463-467].")

    Public MR_PressureDependent As MixingRuleModel = New MixingRuleModel(
        "Pressure Dependent MR₁₂ = (1 - k₁₂) + (k₁₂ - k₂₁) * (P / Pc₁) ^ C₁₂",
        "Pressure Dependent Mixing Rule",
        "  a = ∑ ∑ z₁ z₂ * MR₁₂ * √(a₁ a₂)" & vbCrLf & vbCrLf &
        "  b = ∑ z₁ b₁" & vbCrLf & vbCrLf &
        "  where" & vbCrLf & vbCrLf &
        "      MR₁₂ = (1 - k₁₂) + (k₁₂ - k₂₁) * (P / Pc₁) ^ C₁₂" & vbCrLf & vbCrLf &
        "      P is the pressure" & vbCrLf & vbCrLf &
        "      Pc₁ is the critical pressure of component 1" & vbCrLf & vbCrLf &
        "      k₁₂, k₂₁, C₁₂ are the Binary Interaction Parameters" & vbCrLf &
        "      By default C₁₂ = 1 if no tuning exists for the binary" & vbCrLf &
        "      z₁ and z₂ are the mole fractions of component 1 and 2" & vbCrLf & vbCrLf &
        "      a₁ and a₂ is a cubic EOS term for component 1 and 2" & vbCrLf & vbCrLf &
        "      a and b are both cubic EOS mixture terms, where only a is" & vbCrLf &
        "      affected by the Binary Interaction Parameters")

    ''' <summary>
    ''' Type and Description are Nothing. In CubicEOS_MixingRule this rule also falls through to the
    ''' second-order formula.
    ''' </summary>
    Public MR_Inbuilt As MixingRuleModel = New MixingRuleModel("Inbuilt", Nothing, Nothing)

    ''' <summary>
    ''' Only these two rules are offered for selection, although all five are registered and
    ''' reachable through FromID and FromName.
    ''' </summary>
    Public MixingRuleModels As MixingRuleModel() = {MR_Standard, MR_CompositionDependent}

#End Region

#Region "Equation of States"

    ''' <summary>
    ''' Returns an untyped value whose runtime type depends on Output: a Double or a Double array.
    ''' It works in two passes: first per-component terms with their mole-fraction sums B and C,
    ''' then a loop over ordered pairs that builds A_Mix and A_T through CubicEOS_MixingRule.
    ''' Indices run 0 To params.NComps, so NComps is the last index and every array has NComps + 1
    ''' entries. SelectedModel_EOS must be a CubicEOSModel.
    ''' </summary>
    Function CubicEOS(ByRef params As CalculationParameters,
                      FlashType As EOSFlashType,
                      T As Double,
                      P_or_v As Double,
                      z As Double(),
                      Phase As EOSPhaseType,
                      Output As EOSCalculationType,
                      BIPType As BIPType)

        ' Zero fractions are overwritten with 1e-100 in the caller's own array, because arrays are
        ' reference types. This keeps z(i)+z(j) above zero in the mixing rules' composition ratio.
        ' For example, z = {0.5, 0} becomes {0.5, 1e-100}, and for i = j = 1 the ratio is 0.5
        ' instead of 0/0.
        For i As Integer = 0 To params.NComps
            If z(i) = 0 Then
                z(i) = 1.0E-100
            End If
        Next
        Dim EOSModel As CubicEOSModel = params.SelectedModel_EOS
        Dim v As Double
        Dim p As Double
        ' Only the given quantity is stored here. The other stays 0 until it is computed from the
        ' compressibility root (PT) or from the explicit equation (TV).
        If FlashType = EOSFlashType.PT Then
            p = P_or_v
        ElseIf FlashType = EOSFlashType.TV Then
            v = P_or_v
        End If
        Dim Zmix As Double
        'Term Calculations
        Dim a_diff(params.NComps) As Double
        ' a_diff, b_diff and c_diff hold dimensional terms, with a not yet multiplied by alpha.
        ' The _T arrays hold dimensionless forms, for example A_i = a_i·alpha_i·p/(R·T)², computed
        ' as OmegaA·alpha·Pr/Tr². a_diff_R and Omega accumulate, for each i, the sums over j of
        ' z_j·MR_ij times the geometric mean of the dimensional and dimensionless a terms
        ' respectively.
        Dim b_diff(params.NComps) As Double
        Dim c_diff(params.NComps) As Double
        Dim params_alpha(params.NComps) As Double
        Dim a_diff_R(params.NComps) As Double
        Dim Omega(params.NComps) As Double
        Dim a_diff_T(params.NComps) As Double
        Dim b_diff_T(params.NComps) As Double
        Dim c_diff_T(params.NComps) As Double

        ' Get Term Values
        Dim Tr As Double
        Dim Pr As Double
        ' A_T, B_T and C_T are the dimensionless mixture sums, which need the pressure. A_Mix, B
        ' and C are the dimensional mixture terms used by the TV pressure equation.
        Dim A_T As Double = 0
        Dim B_T As Double = 0
        Dim C_T As Double = 0
        Dim A_Mix As Double = 0
        Dim B As Double = 0
        Dim C As Double = 0
        For i As Integer = 0 To params.NComps
            If z(i) = 0 Then Continue For
            Tr = T / params.Tc(i)
            If FlashType = EOSFlashType.PT Then
                Pr = p / params.Pc(i)
            End If
            ' Alpha is kept apart from a_diff so that both the pair loop and TV mode can combine
            ' it with params_alpha.
            a_diff(i) = EOSModel.OmegaA(params, i) * (GasConstant.Value * params.Tc(i)) ^ 2 / params.Pc(i)
            b_diff(i) = EOSModel.OmegaB(params, i) * (GasConstant.Value * params.Tc(i)) / params.Pc(i)
            c_diff(i) = EOSModel.OmegaC(params, i) * (GasConstant.Value * params.Tc(i)) / params.Pc(i)
            params_alpha(i) = EOSModel.Alpha(params, i, Tr)
            ' The dimensionless terms need p, so in TV mode they are built only after p has been
            ' computed.
            If FlashType = EOSFlashType.PT Then
                a_diff_T(i) = EOSModel.OmegaA(params, i) * params_alpha(i) * Pr / (Tr ^ 2)
                b_diff_T(i) = EOSModel.OmegaB(params, i) * Pr / Tr
                c_diff_T(i) = EOSModel.OmegaC(params, i) * Pr / Tr
                B_T += z(i) * b_diff_T(i)
                C_T += z(i) * c_diff_T(i)
            End If
            ' b and c are mixed linearly with the mole fractions; only a passes through the mixing
            ' rule.
            B += z(i) * b_diff(i)
            C += z(i) * c_diff(i)
        Next

        Dim MixingRule As Double
        ' Covers all ordered pairs, including i = j, because MR_ij and MR_ji differ when kij ≠
        ' kji. For two components: A_Mix = z0²·MR00·a0α0 + z0·z1·(MR01+MR10)·√(a0α0·a1α1) +
        ' z1²·MR11·a1α1.
        For i As Integer = 0 To params.NComps

            If z(i) = 0 Then Continue For
            a_diff_R(i) = 0
            Omega(i) = 0

            For j As Integer = 0 To params.NComps
                If z(j) = 0 Then Continue For

                MixingRule = CubicEOS_MixingRule(params, BIPType, p, z, i, j)

                If FlashType = EOSFlashType.PT Then
                    A_T += z(i) * z(j) * MixingRule * Sqrt(a_diff_T(i) * a_diff_T(j))
                End If
                A_Mix += z(i) * z(j) * MixingRule * Sqrt(a_diff(i) * params_alpha(i) * (a_diff(j) * params_alpha(j)))


                a_diff_R(i) += z(j) * MixingRule * Sqrt(a_diff(i) * params_alpha(i) * (a_diff(j) * params_alpha(j)))
                Omega(i) += z(j) * MixingRule * Sqrt(a_diff_T(i) * a_diff_T(j))
            Next
        Next

        If FlashType = EOSFlashType.PT Then

            ' These are the coefficients of the monic cubic Z³ + Comp1·Z² + Comp2·Z + Comp3 = 0.
            ' With C_T = B_T (Peng–Robinson) they reduce to B−1, A−3B²−2B and B³+B²−AB; with C_T =
            ' 0 they reduce to −1, A−B−B² and −AB.
            Dim Comp1 As Double = C_T - 1
            Dim Comp2 As Double = A_T - (2 * B_T * C_T) - B_T ^ 2 - (B_T + C_T)
            Dim Comp3 As Double = (B_T ^ 2 * C_T) + (B_T * C_T) - (A_T * B_T)
            'Here the phase needs to be selected
            If Phase = EOSPhaseType.Overall Then
                Zmix = CompressibilityFinder(params, EOSPhaseType.Liquid, Comp1, Comp2, Comp3)
            Else
                Zmix = CompressibilityFinder(params, Phase, Comp1, Comp2, Comp3)
            End If
            ' v = Z·R·T/p from the chosen root; this is the value Density returns.
            v = Zmix * GasConstant.Value * T / p

        End If

        If FlashType = EOSFlashType.TV Then

            ' Explicit form p = R·T/(v − b) − a/(v(v+b) + c(v − b)), using the dimensional mixture
            ' terms. With Output = Pressure the function returns here.
            p = GasConstant.Value * T / (v - B) - A_Mix / (v * (v + B) + C * (v - B))
            If Output = EOSCalculationType.Pressure Then Return p

            ' Compressibility follows from the computed p, and the dimensionless terms are then
            ' rebuilt with that p for the fugacity formulas.
            Zmix = p * v / (GasConstant.Value * T)
            For i As Integer = 0 To params.NComps
                Pr = p / params.Pc(i)
                Tr = T / params.Tc(i)
                a_diff_T(i) = EOSModel.OmegaA(params, i) * params_alpha(i) * Pr / Tr ^ 2
                b_diff_T(i) = EOSModel.OmegaB(params, i) * Pr / Tr
                c_diff_T(i) = EOSModel.OmegaC(params, i) * Pr / Tr
                B_T += z(i) * b_diff_T(i)
                C_T += z(i) * c_diff_T(i)
            Next

            For i As Integer = 0 To params.NComps
                a_diff_R(i) = 0
                Omega(i) = 0
                For j As Integer = 0 To params.NComps
                    MixingRule = CubicEOS_MixingRule(params, BIPType, p, z, i, j)
                    A_T += z(i) * z(j) * MixingRule * Sqrt(a_diff_T(i) * a_diff_T(j))
                    Omega(i) += z(j) * MixingRule * Sqrt(a_diff_T(i) * a_diff_T(j))
                Next
            Next
        End If
        ' Density returns v rather than a mass density: in PT the value from Zmix, in TV the
        ' volume passed in.
        If Output = EOSCalculationType.Density Then
            Return v
        ElseIf Output = EOSCalculationType.EquilibriumCoefficients Or Output = EOSCalculationType.Fugacity Then
            ' Calculate the Phase Factor
            Dim fugacities(params.NComps) As Double

            ' fugacities(i) first holds ln φ_i from one of three analytic formulas and is
            ' exponentiated below.
            For i As Integer = 0 To params.NComps
                If z(i) = 0 Then Continue For

                ' VB's And/Or evaluate both operands, so Name is read even when the rule equals
                ' MR_Standard, and SelectedModel_MixingRule must not be Nothing. A cubic model
                ' with MR_Standard or a name containing "P " takes this general b/c formula.
                If params.SelectedModel_EOS.Type = EOSModelType.Cubic And
                (params.SelectedModel_MixingRule = MR_Standard Or params.SelectedModel_MixingRule.Name.Contains("P ")) Then
                    ' For C_T = B_T these become omega1 = √2·B_T and omega2 = Zmix + B_T. omega2 −
                    ' omega1 must stay positive, or the log yields NaN, which is replaced further
                    ' below.
                    Dim omega1 As Double = Sqrt(B_T * C_T + (B_T + C_T) ^ 2 / 4)
                    Dim omega2 As Double = Zmix + (B_T + C_T) / 2
                    Dim omega3 As Double = Log((omega2 + omega1) / (omega2 - omega1))

                    fugacities(i) = -Log(Zmix - B_T) +
                    b_diff_T(i) / (Zmix - B_T) - Omega(i) / omega1 * omega3 +
                    A_T * (b_diff_T(i) + c_diff_T(i)) /
                    (2 * (omega2 ^ 2 - omega1 ^ 2)) +
                    (A_T / (8 * omega1 ^ 3)) *
                    (c_diff_T(i) * (3 * B_T + C_T) +
                     b_diff_T(i) * (3 * C_T + B_T)) *
                    (omega3 - (2 * omega2 * omega1 /
                               (omega2 ^ 2 - omega1 ^ 2)))

                ElseIf params.SelectedModel_EOS = EOS_PengRobinson And params.SelectedModel_MixingRule.Name.Contains("^ C") And Not params.SelectedAlgorithm_VLE = VLEAlgorithm.Numeric Then

                    'Old Way
                    Dim summation2 As Double = 0
                    ' For each pair, kij, kji, Cij and Cji are read, and alpha2 combines x =
                    ' z_i/(z_i + z_j) raised to those exponents.
                    For j As Integer = 0 To params.NComps
                        Dim kij, kji, Cij, Cji, alpha2 As Double
                        If BIPType = EquationsOfState.BIPType.VLE Then
                            kij = params.BIP_kij_VLE(i, j)
                            kji = params.BIP_kij_VLE(j, i)
                            Cij = params.BIP_Cij_VLE(i, j)
                            Cji = params.BIP_Cij_VLE(j, i)
                        End If
                        If BIPType = EquationsOfState.BIPType.SLE Then
                            kij = params.BIP_kij_SLE(i, j)
                            kji = params.BIP_kij_SLE(j, i)
                            Cij = params.BIP_Cij_SLE(i, j)
                            Cji = params.BIP_Cij_SLE(j, i)
                        End If

                        ' For example, Cij = Cji = 1 and z_i = z_j give x = 0.5 and alpha2 = 0.5 +
                        ' 0.25 − 0.25 = 0.5. The pair factor is then 2 − kij − kji + 0.5·(kij −
                        ' kji).
                        alpha2 = (z(i) / (z(i) + z(j))) ^ Cij + Cij * z(i) * z(j) / (z(i) + z(j)) ^ 2 * (z(i) / (z(i) + z(j))) ^ (Cij - 1) + (Cji * z(i) / (z(i) + z(j)) - 1) * (z(j) / (z(i) + z(j))) ^ Cji
                        summation2 += z(j) * Sqrt(a_diff_T(i) * a_diff_T(j)) * (2 - kij - kji + (kij - kji) * (alpha2))
                    Next
                    ' Dividing by A_T puts summation2 on the same scale as b_i/B_T in the formula
                    ' below.
                    summation2 /= A_T
                    ' Zmix − B_T and the second log argument must stay positive; otherwise the
                    ' result is NaN and becomes 0.01 below.
                    fugacities(i) = (b_diff_T(i) / B_T) * (Zmix - 1) - Log(Zmix - B_T) _
                                + (A_T / ((2) ^ (3 / 2) * B_T)) * ((b_diff_T(i) / B_T) - summation2) * Log((Zmix + 2.414213562373095 * B_T) / (Zmix - 0.41421356237309515 * B_T))

                ElseIf params.SelectedModel_EOS = EOS_PengRobinson And Not params.SelectedAlgorithm_VLE = VLEAlgorithm.Numeric Then
                    ' Old Way Improved
                    Dim A_alpha1 As Double = 1
                    ' The composition terms use fixed exponents 1 and 2 instead of the pair's Cij
                    ' and Cji; Cij enters only through the (1 − Cij) factors.
                    Dim B_alpha1 As Double = 1
                    Dim A_alpha2 As Double = 2
                    Dim B_alpha2 As Double = 2
                    Dim summation2 As Double = 0
                    ' On the first component, z is reassigned to the result of Normalise. Later
                    ' components and the Fugacity output use that array, while the caller's
                    ' variable still refers to the array it passed in.
                    If i = 0 Then
                        z = Normalise(z)
                    End If
                    For j As Integer = 0 To params.NComps
                        Dim kij As Double
                        Dim kji As Double
                        Dim Cij As Double
                        Dim Cji As Double
                        Dim alpha1 As Double
                        Dim alpha2 As Double
                        If BIPType = EquationsOfState.BIPType.VLE Then
                            kij = params.BIP_kij_VLE(i, j)
                            kji = params.BIP_kij_VLE(j, i)
                            Cij = params.BIP_Cij_VLE(i, j)
                            Cji = params.BIP_Cij_VLE(j, i)
                        End If
                        If BIPType = EquationsOfState.BIPType.SLE Then
                            kij = params.BIP_kij_SLE(i, j)
                            kji = params.BIP_kij_SLE(j, i)
                            Cij = params.BIP_Cij_SLE(i, j)
                            Cji = params.BIP_Cij_SLE(j, i)
                        End If

                        ' With exponent 1, alpha1 simplifies to 4x − 2x² − 1 for x = z_i/(z_i +
                        ' z_j). For example, it is 0.5 at x = 0.5 and 1 at x = 1.
                        alpha1 = (z(i) / (z(i) + z(j))) ^ A_alpha1 + A_alpha1 * z(i) * z(j) / (z(i) + z(j)) ^ 2 * (z(i) / (z(i) + z(j))) ^ (A_alpha1 - 1) + (B_alpha1 * z(i) / (z(i) + z(j)) - 1) * (z(j) / (z(i) + z(j))) ^ B_alpha1
                        alpha2 = (z(i) / (z(i) + z(j))) ^ A_alpha2 + A_alpha2 * z(i) * z(j) / (z(i) + z(j)) ^ 2 * (z(i) / (z(i) + z(j))) ^ (A_alpha2 - 1) + (B_alpha2 * z(i) / (z(i) + z(j)) - 1) * (z(j) / (z(i) + z(j))) ^ B_alpha2
                        ' With Cij = 1 both (1 − Cij) terms vanish, and the pair factor reduces to
                        ' 2 − kij − kji + (kij − kji)·alpha1.
                        summation2 += z(j) * Sqrt(a_diff_T(i) * a_diff_T(j)) * (2 - kij - kji + (kij - kji) * (alpha1) + (1 - Cij) + (1 - Cij) * alpha2)
                    Next
                    summation2 /= A_T
                    fugacities(i) = (b_diff_T(i) / B_T) * (Zmix - 1) - Log(Zmix - B_T) _
                                + (A_T / ((2) ^ (3 / 2) * B_T)) * ((b_diff_T(i) / B_T) - summation2) * Log((Zmix + 2.414213562373095 * B_T) / (Zmix - 0.41421356237309515 * B_T))
                Else
                    ' No analytic formula applies, so the shared params switch to Numeric, which
                    ' also keeps both Peng–Robinson branches off on later calls. fugacities(i)
                    ' stays 0 here and becomes 1 after Exp.
                    params.SelectedAlgorithm_VLE = VLEAlgorithm.Numeric
                End If
                fugacities(i) = Exp(fugacities(i))
                ' A negative log argument yields NaN; it is replaced by a fixed coefficient of
                ' 0.01 rather than passed on.
                If Double.IsNaN(fugacities(i)) Then fugacities(i) = 0.01
            Next
            If Output = EOSCalculationType.EquilibriumCoefficients Then
                Return fugacities
            Else
                Dim FugacityVapour(params.NComps) As Double
                For i As Integer = 0 To params.NComps
                    If z(i) = 0 Then Continue For
                    ' Fugacity is z_i·φ_i·p. For example, z = 0.4, φ = 0.9 and p = 5e6 give 1.8e6
                    ' in the units of p.
                    FugacityVapour(i) = z(i) * fugacities(i) * p
                Next
                Return FugacityVapour
            End If
        ElseIf Output = EOSCalculationType.MixtureFugacityCoefficient Then
            ' Because Sqr is the negative of the root, the log argument equals (omega2 +
            ' omega1)/(omega2 − omega1) from the general branch. The negative sign moves into the
            ' A_T/(2·Sqr) factor.
            Dim Sqr = -Sqrt(B_T * C_T + (B_T + C_T) ^ 2 / 4)
            Return (Exp(Zmix - 1 - Log(Zmix - B_T) + A_T / (2 * Sqr) * Log((Zmix - Sqr + (B_T + C_T) / 2) / (Zmix + Sqr + (B_T + C_T) / 2))))
        End If

    End Function

    ''' <summary>
    ''' Returns the pair factor MR_ij that multiplies √(a_i a_j) in CubicEOS. The rule is chosen by
    ''' ID equality against the module-level rules, and the parameters come from the table selected
    ''' by BIPType. The result need not be symmetric, which is why CubicEOS sums both orders.
    ''' </summary>
    Function CubicEOS_MixingRule(ByRef params As CalculationParameters,
                                 BIPType As BIPType,
                                 Pressure As Double,
                                 z As Double(),
                                 i As Integer,
                                 j As Integer)
        Dim MixingRule As Double

        If params.SelectedModel_MixingRule = MR_Standard Then
            Dim kij As Double
            If BIPType = EquationsOfState.BIPType.VLE Then
                kij = params.BIP_kij_VLE(i, j)
            End If
            If BIPType = EquationsOfState.BIPType.SLE Then
                kij = params.BIP_kij_SLE(i, j)
            End If
            ' For example, kij = 0.1 gives 0.9. Only kij is read, so any asymmetry comes from the
            ' table alone.
            MixingRule = 1 - kij
        ElseIf params.SelectedModel_MixingRule = MR_CompositionDependent Then
            Dim kij As Double
            Dim kji As Double
            Dim Cij As Double
            If BIPType = EquationsOfState.BIPType.VLE Then
                kij = params.BIP_kij_VLE(i, j)
                kji = params.BIP_kij_VLE(j, i)
                Cij = params.BIP_Cij_VLE(i, j)
            End If
            If BIPType = EquationsOfState.BIPType.SLE Then
                kij = params.BIP_kij_SLE(i, j)
                kji = params.BIP_kij_SLE(j, i)
                Cij = params.BIP_Cij_SLE(i, j)
            End If
            ' For example, kij = 0.1, kji = 0.05, Cij = 1, z_i = 0.2 and z_j = 0.6 give x = 0.25
            ' and MR = 0.9 + 0.05·0.25 = 0.9125. This relies on z(i)+z(j) > 0, which CubicEOS
            ' ensures.
            MixingRule = 1 - kij + (kij - kji) * (z(i) / (z(i) + z(j))) ^ Cij

        ElseIf params.SelectedModel_MixingRule = MR_PressureDependent Then
            Dim kij As Double
            Dim kji As Double
            Dim Cij As Double
            If BIPType = EquationsOfState.BIPType.VLE Then
                kij = params.BIP_kij_VLE(i, j)
                kji = params.BIP_kij_VLE(j, i)
                Cij = params.BIP_Cij_VLE(i, j)
            End If
            If BIPType = EquationsOfState.BIPType.SLE Then
                kij = params.BIP_kij_SLE(i, j)
                kji = params.BIP_kij_SLE(j, i)
                Cij = params.BIP_Cij_SLE(i, j)
            End If
            ' Raises the pressure reduced by the critical pressure of component i to the power
            ' Cij.
            MixingRule = 1 - kij + (kij - kji) * ((Pressure / params.Pc(i)) ^ Cij)

        Else

            Dim kij As Double
            Dim kji As Double
            Dim Cij As Double
            If BIPType = EquationsOfState.BIPType.VLE Then
                kij = params.BIP_kij_VLE(i, j)
                kji = params.BIP_kij_VLE(j, i)
                Cij = params.BIP_Cij_VLE(i, j)
            End If
            If BIPType = EquationsOfState.BIPType.SLE Then
                kij = params.BIP_kij_SLE(i, j)
                kji = params.BIP_kij_SLE(j, i)
                Cij = params.BIP_Cij_SLE(i, j)
            End If

            ' Also used for MR_Inbuilt and any other unmatched rule. With Cij = 1 the last term
            ' vanishes; for example, kij = 0.1, kji = 0.05 and x = 0.25 give 0.9125.
            MixingRule = 1 - kij + (kij - kji) * (z(i) / (z(i) + z(j))) ^ 1 + (1 - Cij) * (z(i) / (z(i) + z(j))) ^ 2
        End If
        Return MixingRule

    End Function

     ''' <summary>
     ''' Picks one root of Z³ + a·Z² + b·Z + c = 0, where CubicEOS passes Comp1 to Comp3.
     ''' Non-numeric or infinite coefficients set params.Kill and return Nothing, which reads as 0
     ''' when used as a Double.
     ''' </summary>
     Function CompressibilityFinder(ByRef params As CalculationParameters, Phase As EOSPhaseType, a As Double, b As Double, c As Double)
        If Not IsNumeric(a) Or Not IsNumeric(b) Or Not IsNumeric(c) Or
        Double.IsInfinity(a) Or Double.IsInfinity(b) Or
        Double.IsInfinity(c) Then
            params.Kill = True
            Return Nothing
        End If
        ' Each row of the result is one root. A row counts only if column 0 is positive and column
        ' 1 is exactly 0.
        Dim Results(,) As Double = CubicSolver(a, b, c)
        ' VapourZ starts at 0 and LiquidZ at 100, so with no positive root, vapour gets 0 and
        ' liquid gets 100. A single positive root goes to both phases. With roots 0.05, 0.3 and
        ' 0.85, liquid gets 0.05 and vapour gets 0.85.
        Dim VapourZ As Double = 0
        Dim LiquidZ As Double = 100
        Dim Warn(2) As Boolean
        For h As Integer = 0 To 2
            ' Check that a real positive solution can be found.
            If Results(h, 0) > 0 And Results(h, 1) = 0 And Not Warn(h) Then
                ' If it's found and it's a vapour
                ' Select the maximum real root
                If VapourZ < Results(h, 0) Then VapourZ = Results(h, 0)
                ' If it's found and it's a liquid
                ' Select the minimum real root
                If LiquidZ > Results(h, 0) Then LiquidZ = Results(h, 0)
            End If
        Next

        If LiquidZ < 0 Then
            LiquidZ = 0.0001
        End If
        Dim CompressibilityFactor As Double
        ' Every phase other than Liquid, Overall included, gets the largest root.
        If Phase = EOSPhaseType.Liquid Then
            CompressibilityFactor = LiquidZ
        Else
            CompressibilityFactor = VapourZ
        End If

        Return CompressibilityFactor
    End Function

    ''' <summary>
    ''' The cubic models always come first, then the two Trend models if
    ''' CalculationData.TrendExists, then the three DLL models if
    ''' CalculationData.ThermoFASTDLLExists. With both flags set there are 6 + 2 + 3 = 11 entries,
    ''' with Trend at indices 6–7 and DLL at 8–10; with neither flag, only the 6 cubics.
    ''' </summary>
    Public Sub UpdateEOSModelSet()

        Dim NumberOfCubics As Integer = EOSSet_Cubics.Length
        Dim NumberOfTrendModels As Integer = If(CalculationData.TrendExists, EOSSet_Trend3.Length, 0)
        Dim NumberOfThermoFASTDLLModels As Integer = If(CalculationData.ThermoFASTDLLExists, EOSSet_ThermoFASTDLL.Length, 0)
        Dim NumberOfModels As Integer = NumberOfCubics + NumberOfTrendModels + NumberOfThermoFASTDLLModels
        ' ReDim without Preserve allocates a new array, so any reference held to the previous list
        ' keeps its old contents.
        ReDim EquationOfStateModels(0 To NumberOfModels - 1)

        Dim Pos As Integer = 0
        Array.Copy(EOSSet_Cubics, 0, EquationOfStateModels, Pos, NumberOfCubics)
        Pos += NumberOfCubics
        If NumberOfTrendModels > 0 Then
            Array.Copy(EOSSet_Trend3, 0, EquationOfStateModels, Pos, NumberOfTrendModels)
            Pos += NumberOfTrendModels
        End If
        If NumberOfThermoFASTDLLModels > 0 Then
            Array.Copy(EOSSet_ThermoFASTDLL, 0, EquationOfStateModels, Pos, NumberOfThermoFASTDLLModels)
        End If

    End Sub

    Sub InitializeModels()
    End Sub


#End Region

End Module
