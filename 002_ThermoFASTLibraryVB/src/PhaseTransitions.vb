''' <summary>
''' Holds a fixed catalogue of 26 cooling pathways as module fields, each a BakerMayPathway built
''' with a name, description, two flags and a minimum component count. Each constructor call takes
''' the next number from a shared counter and registers the instance in two shared dictionaries, so
''' FromName and FromPath hand back the same objects that the module fields and the BakerMayPathways
''' array hold. Because numbering follows construction order, the textual order of the field
''' declarations decides each PathNumber. The instances only exist once the module's field
''' initializers have run, so a lookup is only guaranteed to find entries after some
''' PhaseTransitions member has been accessed.
''' </summary>
Public Module PhaseTransitions
    'The following includes definitions of all terms for individual pathways, as well as a listing of all possible pathways
    Public Class BakerMayPathway
        ''' <summary>
        ''' Running total of constructed pathways, shared by every instance; it starts at 0 and only
        ''' the constructor increments it, so after the module initializes it equals 26. Being
        ''' public and writable, any outside change shifts the numbers given to pathways built
        ''' afterwards.
        ''' </summary>
        Public Shared Count As Integer = 0

        ''' <summary>
        ''' One-based position in construction order, copied from Count by the constructor: the
        ''' first field, LiquidToSolid, gets 1 and the last, SlveSolidRetrogradeToVle, gets 26,
        ''' matching the "#n" cited in each description. Setting it later does not re-key
        ''' PathLookup.
        ''' </summary>
        Public Property PathNumber As Integer
        ''' <summary>
        ''' Across the catalogue this is True for pathways 1 to 6, 16 and 17, and False for all
        ''' others.
        ''' </summary>
        Public Property CanBeHset As Boolean
        ''' <summary>
        ''' True for pathways 5 and 7 to 15 and 18 to 26; together with CanBeHset, no entry has both
        ''' flags False, and only LiquidToSle (5) has both True.
        ''' </summary>
        Public Property CanBeBelowHset As Boolean
        ''' <summary>
        ''' Takes the values 1 (pathways 1 and 2), 2 (pathways 3 to 15) or 3 (pathways 16 to 26), so
        ''' it never decreases as the path number rises.
        ''' </summary>
        Public Property MinimumComponentCount As Integer
        ''' <summary>
        ''' Also the key in NameLookup and the text ToString returns; reassigning it after
        ''' construction leaves the dictionary still keyed by the old name.
        ''' </summary>
        Public Property Name As String
        Public Property Description As String


        ''' <summary>
        ''' Filled only by the constructor; the default string comparer is ordinal and
        ''' case-sensitive, so a key must match a Name exactly.
        ''' </summary>
        Private Shared ReadOnly NameLookup As New Dictionary(Of String, BakerMayPathway)
        ''' <summary>
        ''' Keyed by PathNumber, so with the module's table the valid keys are 1 through 26.
        ''' </summary>
        Private Shared ReadOnly PathLookup As New Dictionary(Of Integer, BakerMayPathway)
        ''' <summary>
        ''' Checks ContainsKey before indexing so an unknown name yields Nothing instead of a
        ''' KeyNotFoundException; "liquid to solid" returns Nothing because case must match "Liquid
        ''' to Solid" exactly. A Nothing argument makes the dictionary throw ArgumentNullException.
        ''' </summary>
        Public Shared Function FromName(ByVal _name As String) As BakerMayPathway
            Return If(NameLookup.ContainsKey(_name), NameLookup(_name), Nothing)
        End Function

        ''' <summary>
        ''' Returns the pathway registered under the given number, or Nothing when no pathway holds
        ''' that number, such as 0 or 27 for the module's table.
        ''' </summary>
        Public Shared Function FromPath(ByVal _path As String) As BakerMayPathway
            Dim key As Integer
            Return If(Integer.TryParse(_path, key) AndAlso PathLookup.ContainsKey(key), PathLookup(key), Nothing)
        End Function

        ''' <summary>
        ''' Every pathway of the catalogue, in path-number order, as the module's BakerMayPathways
        ''' array holds them; reading it runs the module's field initializers first.
        ''' </summary>
        Public Shared ReadOnly Property Items As IEnumerable(Of BakerMayPathway)
            Get
                Return BakerMayPathways
            End Get
        End Property


        ''' <summary>
        ''' Every construction both numbers and registers the new instance, so creating a pathway
        ''' anywhere else takes the next number (27 after the module's table) and becomes visible
        ''' through both lookups.
        ''' </summary>
        Public Sub New(
                       _name As String,
                       _description As String,
                       _canBeHset As Boolean,
                       _canBeBelowHset As Boolean,
                       _minimumComponentCount As Integer
        )
            Name = _name
            Description = _description
            CanBeHset = _canBeHset
            CanBeBelowHset = _canBeBelowHset
            MinimumComponentCount = _minimumComponentCount
            ' Incrementing before copying makes numbering start at 1 rather than 0.
            Count += 1
            PathNumber = Count
            ' Dictionary.Add throws on a repeated or Nothing name; in that case Count has already
            ' advanced and the instance is absent from both lookups, so the next pathway's number
            ' skips one.
            NameLookup.Add(Name, Me)
            ' Registered second, so an instance only appears in PathLookup if its name was
            ' accepted by NameLookup first.
            PathLookup.Add(PathNumber, Me)
        End Sub

        ''' <summary>
        ''' Any string conversion or list display that relies on ToString shows the pathway name
        ''' rather than the type name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>
    ''' First construction in the module, so it receives PathNumber 1; it allows a single component
    ''' and sets CanBeHset True with CanBeBelowHset False.
    ''' </summary>
    Public LiquidToSolid As New BakerMayPathway(
        "Liquid to Solid",
        "The liquid to solid transition is the most common for pure components as the solidification point usually occurs at a temperature below the fluid’s saturation temperature for a given pressure, as shown by pathway #1 in the Baker-May classification table*." &
        " This transition creates a solid-liquid equilibrium boundary line. Alternatively, this transition can occur at a binary system’s eutectic point, where the composition produces the mixture’s lowest melting temperature at a given pressure.",
        True, False, 1)

    ''' <summary>
    ''' Second construction, PathNumber 2, and the last entry whose minimum component count is 1.
    ''' </summary>
    Public VapourToSolid As New BakerMayPathway(
        "Vapour to Solid",
        "The vapour to solid transition occurs in components that undergo sublimation as shown by pathway #2 in the Baker-May classification table*, where the component’s saturation temperature would otherwise be below its melting point as seen in the low pressure region for carbon dioxide. This phase transition creates a solid-vapour equilibrium boundary.",
        True, False, 1)

    ''' <summary>
    ''' PathNumber 3 and the first entry that needs at least two components.
    ''' </summary>
    Public VapourToSve As New BakerMayPathway(
        "Vapour to SVE",
        "Transition between a vapour and solid-vapour region as shown by pathway #3 in the Baker-May classification table*. This phase transition occurs when the solute's volatility is significantly different to that of the solvent." &
        " A vapour-liquid equilibrium region might often appear upon cooling instead of a solid-vapour equilibrium region. In some systems, however, the condensed phase contains compounds that are sufficiently heavy to solidify rather than form a liquid at this temperature.",
        True, False, 2)

    Public VleToSve As New BakerMayPathway(
        "VLE to SVE",
        "Transition from a vapour-liquid equilibrium region to a solid-vapour equilibrium region through a solid-liquid-vapour equilibrium boundary: see pathway #4 in the Baker-May classification table*." &
        " Upon cooling, a heavy solute compound in the liquid phase is able to solidify. Upon precipitation the remaining liquid phase solvent is sufficiently volatile that it flashes into a single vapour phase.",
        True, False, 2)

    ''' <summary>
    ''' PathNumber 5 and the only entry constructed with both CanBeHset and CanBeBelowHset True.
    ''' </summary>
    Public LiquidToSle As New BakerMayPathway(
        "Liquid to SLE",
        "Transition from a single-phase liquid region to a solid-liquid equilibrium region: see pathway #5 in the Baker-May classification table*. This is one of the most common types of transition involving a solid phase" &
        " and, when it is the highest solid equilibrium temperature, it is also known as the liquidus point. This transition can also occur at lower temperatures: for example, upon cooling a solid-vapour" _
        & " equilibrium region may go through a dew-point transition, with the resulting liquid phase able to completely re-dissolve the solid solute. Further cooling at constant pressure may then force the" &
        " system through a bubble point, producing a single liquid phase, after which further reductions in temperature would eventually result in the formation of a solid-liquid equilibrium condition.",
        True, True, 2)

    ''' <summary>
    ''' PathNumber 6, the last two-component entry with CanBeHset True.
    ''' </summary>
    Public LiquidToSleLiquidRetrograde As New BakerMayPathway(
        "Liquid to SLE (Liquid Retrograde)",
        "Transition from a single-phase liquid region to a solid-liquid equilibrium region, within which further" &
        " reductions in temperature produce a liquid phase with increasing volatility: see pathway #6 in the Baker-May classification table*.",
        True, False, 2)

    ''' <summary>
    ''' PathNumber 7 and the first entry with CanBeHset False; every following entry up to 15
    ''' repeats the flags False, True with two components.
    ''' </summary>
    Public SleLiquidRetrogradeToSveSlve As New BakerMayPathway(
        "SLE (Liquid Retrograde) to SVE (SLVE)",
        "Transition from a solid-liquid equilibrium region to a solid-vapour equilibrium region through a solid-liquid-vapour equilibrium boundary: see pathway #7 in the Baker-May classification table*." &
        " The liquid in the SLE region exhibits retrograde behaviour, as does the vapour in the SVE region, with the amount of solid present decreasing with decreasing temperature.",
        False, True, 2)


    Public SveToSleSlve As New BakerMayPathway(
        "SVE to SLE (SLVE)",
        "Transition from a solid-vapour equilibrium region to a solid-liquid equilibrium region through a solid-liquid-vapour equilibrium boundary: see pathway #8 in the Baker-May classification table*. Possible transition when the gaseous solvent reaches its bubble point upon cooling at constant pressure and condenses into directly to a liquid.",
        False, True, 2)

    Public SveToSleSolidRetrograde As New BakerMayPathway(
        "SVE to SLE (Solid Retrograde)",
        "Transition between a solid-vapour and a solid-liquid region through the creation of a solid-liquid-vapour boundary line: see pathway #9 in the Baker-May classification table*." &
        " The solid phase in the SLE region exhibits retrograde behaviour at temperature below the SLVE line.",
        False, True, 2)


    Public SleSolidRetrogradeToSleNormal As New BakerMayPathway(
        "SLE (Solid Retrograde) to SLE (Normal)",
        "A retrograde-only transition in which a solid-liquid equilibrium region where the behaviour of the solid is initially retrograde (decreasing amount with decreasing temperature) changes to normal behaviour (increasing amount of solid with decreasing temperature)." _
        & " See pathway #10 in the Baker-May classification table*.",
        False, True, 2)

    Public SveToSveSolidRetrograde As New BakerMayPathway(
        "SVE to SVE (Solid Retrograde)",
        "A retrograde-only transition in which a solid-vapour region exhibiting normal behaviour (increasing amount of solid with decreasing temperature) converts to retrograde behaviour (decreasing amount with" &
        " decreasing temperature). See pathway #11 in the Baker-May classification table*.",
        False, True, 2)


    Public SveToVleSlve As New BakerMayPathway(
        "SVE to VLE (SLVE) [or SVE (Solid Retrograde) to VLE]",
        "Transition from a solid-vapour equilibrium region to a vapour-liquid equilibrium region creating an SLVE boundary line: see pathway #12 in the Baker-May classification table*." &
        " The solid in the SVE region will exhibit retrograde behaviour (decreasing amount of solid with decreasing temperature) until all the solid is redissolved.",
        False, True, 2)

    ''' <summary>
    ''' PathNumber 13; it is a pathway with no solid phase yet is numbered and looked up like the
    ''' others.
    ''' </summary>
    Public VleToLiquid As New BakerMayPathway(
        "VLE to Liquid",
        "The boundary between the vapour-liquid and liquid region. This non-solid phase transition is included because it can occur at a lower temperature than the highest solid equilibrium temperature: see pathway #13 in the Baker-May classification table*." &
        " It corresponds to a vapour-liquid bubble point that occurs after the initial solid had been redissolved at a higher temperature following liquefaction of the solvent.",
        False, True, 2)

    Public SleSolidRetrogradeToLiquid As New BakerMayPathway(
        "SLE (Solid Retrograde) to Liquid",
        "Transition from a solid-liquid equilibrium region to a liquid phase only region as shown by pathway #14 in the Baker-May classification table*. The solid in the SLE region undergoes retrograde behaviour" &
        " (decreasing amount of solid with decreasing temperature) until all the solid is redissolved.",
        False, True, 2)

    Public SveToLiquid As New BakerMayPathway(
        "SVE to Liquid [or SVE (Solid Retrograde) to Liquid]",
        "Transition from a solid-vapour equilibrium region to a liquid phase only region as shown by pathway #15 in the Baker-May classification table*. The solid in the SVE region undergoes retrograde behaviour" &
        " (decreasing amount of solid with decreasing temperature) until all the solid is redissolved. One reason that a VLE region does not occur before the appearance of a single liquid phase could be" &
        " the most volatile component in the solvent reaches its pure saturation temperature, which prevents a co-existing vapour phase from being established.",
        False, True, 2)

    ''' <summary>
    ''' PathNumber 16 and the first entry requiring three components; it and the next entry revert
    ''' to CanBeHset True, CanBeBelowHset False.
    ''' </summary>
    Public VleToSlveLiquidRetrograde As New BakerMayPathway(
        "VLE to SLVE (Liquid Retrograde)",
        "Transition from a vapour-liquid equilibrium region to a solid-liquid-vapour equilibrium region: see pathway #16 in the Baker-May classification table*. The liquid in the SLVE phase exhibits retrograde" &
        " behaviour (decreasing amount of solid with decreasing temperature).",
        True, False, 3)


    Public VleToSlve As New BakerMayPathway(
        "VLE to SLVE",
        "Transition from a vapour-liquid equilibrium region to a solid-liquid-vapour equilibrium region: see pathway #17 in the Baker-May classification table*. This phase transition can occur in multi-component mixtures" &
        " when the solute’s pure melting temperature is located at within or near the mixture’s vapour-liquid region.",
        True, False, 3)

    ''' <summary>
    ''' PathNumber 18; from here to the end every entry uses False, True and three components.
    ''' </summary>
    Public SleLiquidRetrogradeToSlve As New BakerMayPathway("SLE (Liquid Retrograde) to SLVE",
                                                            "Transition from a solid-liquid equilibrium region to a solid-liquid-vapour equilibrium region: see pathway #18 in the Baker-May classification table*." &
                                                            " The liquid in the SLE phase exhibits retrograde behaviour (decreasing amount of solid with decreasing temperature).", False, True, 3)

    Public SleLiquidRetrogradeToSlveLiquidRetrograde As New BakerMayPathway(
        "SLE (Liquid Retrograde) to SLVE (Liquid Retrograde)",
        "Transition from a solid-liquid equilibrium region to a solid-liquid-vapour equilibrium region: see pathway #19 in the Baker-May classification table*." _
        & " Both regions exhibit liquid retrograde behaviour (decreasing amount of solid with decreasing temperature) until (ultimately) all the liquid flashes into the vapour phase.",
        False, True, 3)

    Public SlveLiquidRetrogradeToSve As New BakerMayPathway("SLVE (Liquid Retrograde) to SVE",
                                                            "Transition from a solid-liquid-vapour equilibrium region to a solid-vapour equilibrium region: see pathway #20 in the Baker-May classification table*." &
                                                            " The liquid in the SLVE region exhibits liquid retrograde behaviour (decreasing amount of solid with decreasing temperature) until all the liquid flashes into the vapour phase.", False, True, 3)

    Public SlveToSleSolidRetrograde As New BakerMayPathway(
        "SLVE to SLE (Solid Retrograde)",
        "Transition from a solid-liquid equilibrium region to a solid-liquid-vapour equilibrium region through a solid-liquid-vapour equilibrium boundary: see pathway #21 in the Baker-May classification table*." _
        & " The liquid in the SLE region exhibits liquid retrograde behaviour (decreasing amount of solid with decreasing temperature) at lower temperatures.",
        False, True, 3)

    Public SlveToSle As New BakerMayPathway("SLVE to SLE",
                                            "Transition from a vapour-liquid-solid equilibrium region to a solid-liquid equilibrium region as indicated by pathway #22 in the Baker-May classification table*.",
                                            False, True, 3)

    Public SveToSlve As New BakerMayPathway("SVE to SLVE",
                                            "Transition from a solid-vapour equilibrium region to a solid-liquid-vapour equilibrium region, as indicated by pathway #23 in the Baker-May classification table*.",
                                            False, True, 3)

    Public SveToSlveSolidRetrograde As New BakerMayPathway(
        "SVE to SLVE (Solid Retrograde)",
        "Transition from a solid-vapour equilibrium region to solid-liquid-vapour equilibrium region: see pathway #24 in the Baker-May classification table*. The solid in the SLVE region exhibits retrograde behaviour (decreasing amount of solid with decreasing temperature).",
        False, True, 3)

    Public SlveSolidRetrogradeToLiquid As New BakerMayPathway(
        "SLVE (Solid Retrograde) to Liquid",
        "Transition from a solid-liquid-vapour equilibrium region to a liquid phase only region: see pathway #25 in the Baker-May classification table*. The solid in the SLVE region exhibits retrograde behaviour" &
        " (decreasing amount of solid with decreasing temperature). A possible reason that two phases disappear simultaneously rather than creating a VLE region is that the most volatile component" _
        & " in the solvent reaches its pure saturation temperature which prevents a co-existing vapour phase from forming.",
        False, True, 3)

    ''' <summary>
    ''' Last construction, PathNumber 26, leaving Count at 26.
    ''' </summary>
    Public SlveSolidRetrogradeToVle As New BakerMayPathway("SLVE (Solid Retrograde) to VLE",
                                                           "Transition from a solid-liquid-vapour equilibrium region to a vapour-liquid equilibrium region: see pathway #26 in the Baker-May classification table. The solid in the SLVE region exhibits retrograde behaviour (decreasing amount of solid with decreasing temperature).",
                                                           False, True, 3)

    'Retrograde behaviour is a common term used throughout the different transitions and refers to a decrease in the amount of a given phase with decreasing temperature, in contrast to normal behaviour, where the
    'amount of that phase would otherwise increase as the temperature is lowered. This is conceptually similar to retrograde condensation1. For example, the normal behaviour of a solid-liquid system is to increase
    'the amount of solid as the temperature decreases; however, in mixtures a retrograde behaviour can be found where the amount of solid present decreases as the temperature is lowered. As a conceptual example,
    'consider a mixture at equilibrium with vapour, liquid and solid phases initially present. Upon cooling, as components in the vapour phase begin to liquefy there could be more solvent (or liquid) to help re-dissolve
    'the solute back into solution, thus producing retrograde behaviour of the solid. Solid retrograde behaviour is also possible in the absence of a vapour phase. Consider the isobaric cooling of a solid-liquid system
    'where the normal behaviour of forming additional solid would cause the remaining liquid to become excessively volatile for the system pressure. Increasing the amount of solid with cooling (i.e. normal behaviour)
    'would then require a more extreme type of retrograde behaviour, namely the formation of a vapour phase with a reduction in temperature. Such a system would likely be unstable as the remaining, richer liquid
    'could re-dissolve the solid, and then the heavy liquid could absorb some of the vapour phase. Rather than allow the formation of a vapour phase upon a reduction in temperature, the solid phase instead redissolves
    'in such systems, exhibiting solid retrograde behaviour.
    Public RetrogradeBehaviourDescription As String = ("Retrograde behaviour is a common term used throughout the different transitions and refers to a decrease in the amount of a given phase with decreasing temperature," &
                   " in contrast to normal behaviour, where the amount of that phase would otherwise increase as the temperature is lowered. This is conceptually similar to retrograde condensation1. For example," &
                   " the normal behaviour of a solid-liquid system is to increase the amount of solid as the temperature decreases; however, in mixtures a retrograde behaviour can be found where the amount of solid present" &
                   " decreases as the temperature is lowered. As a conceptual example, consider a mixture at equilibrium with vapour, liquid and solid phases initially present. Upon cooling, as components in the vapour phase" _
                   & " begin to liquefy there could be more solvent (or liquid) to help re-dissolve the solute back into solution, thus producing retrograde behaviour of the solid. Solid retrograde behaviour is also possible" &
                   " in the absence of a vapour phase. Consider the isobaric cooling of a solid-liquid system where the normal behaviour of forming additional solid would cause the remaining liquid to become excessively" _
                   & " volatile for the system pressure. Increasing the amount of solid with cooling (i.e. normal behaviour) would then require a more extreme type of retrograde behaviour, namely the formation of a vapour" _
                   & " phase with a reduction in temperature. Such a system would likely be unstable as the remaining, richer liquid could re-dissolve the solid, and then the heavy liquid could absorb some of the vapour phase." _
                   & " Rather than allow the formation of a vapour phase upon a reduction in temperature, the solid phase instead redissolves in such systems, exhibiting solid retrograde behaviour.")

    ''' <summary>
    ''' Declared after all 26 fields, so their initializers have already run and the array holds the
    ''' constructed instances rather than Nothing. Its order matches construction order, so
    ''' BakerMayPathways(i).PathNumber equals i + 1, for example index 0 is pathway 1 and index 25
    ''' is pathway 26.
    ''' </summary>
    Public BakerMayPathways() As BakerMayPathway = {LiquidToSolid, VapourToSolid, VapourToSve, VleToSve, LiquidToSle, LiquidToSleLiquidRetrograde, SleLiquidRetrogradeToSveSlve, SveToSleSlve, SveToSleSolidRetrograde,
                                                    SleSolidRetrogradeToSleNormal, SveToSveSolidRetrograde, SveToVleSlve, VleToLiquid, SleSolidRetrogradeToLiquid, SveToLiquid, VleToSlveLiquidRetrograde, VleToSlve,
                                                    SleLiquidRetrogradeToSlve, SleLiquidRetrogradeToSlveLiquidRetrograde, SlveLiquidRetrogradeToSve, SlveToSleSolidRetrograde, SlveToSle, SveToSlve, SveToSlveSolidRetrograde,
                                                    SlveSolidRetrogradeToLiquid, SlveSolidRetrogradeToVle}

    Public Sub InitializePhaseTransitions()

    End Sub

End Module
