Imports System
Imports System.Collections.Generic

Imports ThermoFAST_Library_VB.UtilityFunctions

''' <summary>
''' Module-level fields are initialised in declaration order when the module is first used. Every
''' unit must therefore be declared before any array, set, dictionary or constant that names it,
''' because a reference to a later field would capture Nothing. The order in which units are
''' constructed also fixes each unit's numeric ID.
''' </summary>
Public Module PhysicalUnits
    
#Region "Physical units classes"

    ''' <summary>
    ''' Members are implicit integers counted from zero in declaration order, so inserting a member
    ''' renumbers every later one. ConvertPhysicalUnit refuses to convert between two different
    ''' members, even closely related ones such as MassDensity and MolarDensity.
    ''' </summary>
    Public Enum PhysicalUnitType
        Dimensionless
        Pressure
        Temperature
        Mass
        Moles
        Length
        Time
        Area
        Volume
        MolarMass
        MolarVolume
        'Dimensionless quantities
        MassComposition
        ''' <summary>
        ''' Mass and molar compositions are separate types even though both are fractions, because
        ''' ConvertComposition needs the basis to decide whether to multiply or divide by molar
        ''' mass.
        ''' </summary>
        MolarComposition
        'Density unit types
        MassDensity
        ''' <summary>
        ''' Kept apart from MassDensity so that plain unit conversion cannot cross between them;
        ''' ConvertDensity bridges the two using a mixture molar mass.
        ''' </summary>
        MolarDensity
        Velocity
        MassFlowRate
        MolarFlowRate
        'Heat transfer
        HeatTransferCoefficient
        ThermalConductivity
        Viscosity
        Heat
        HeatFlowRate
        HeatCapacity
        MolarHeatCapacity
        MassHeatCapacity
        MolarSpecificEnergy
        MassSpecificEnergy
        EnergyDensity
        'Miscellaneous
        JouleThomsonCoefficient
        Compressibility
        CoefficientOfThermalExpansion
    End Enum

    ''' <summary>
    ''' Explicit values keep each member's number fixed regardless of order, and None is zero, the
    ''' default for an unassigned variable of this type.
    ''' </summary>
    Public Enum DensityType As Integer
        None = 0
        Molar = 1
        Mass = 2
    End Enum
    
    ''' <summary>
    ''' Base for every unit. A unit is defined only by how it maps a value to and from the standard
    ''' unit of its quantity type. Conversion between any two units of one type goes through that
    ''' standard value, so each unit needs one mapping rather than one per pair. Every instance
    ''' registers itself in a shared ID table during construction.
    ''' </summary>
    Public MustInherit Class PhysicalUnit

        ''' <summary>
        ''' Last ID handed out. It starts at zero and is incremented before use, so the first unit
        ''' created gets ID 1 and zero is never a valid ID.
        ''' </summary>
        Private Shared Count As Integer = 0

        ''' <summary>
        ''' Maps each ID to its unit. The constructor adds entries and nothing removes them, so
        ''' every unit ever created stays reachable here for the life of the process.
        ''' </summary>
        Private Shared ReadOnly IDLookup As New Dictionary(Of Integer, PhysicalUnit)

        ''' <summary>
        ''' Returns the unit registered under ID, or Nothing when no unit has that ID, for example
        ''' 0, a negative number or a number above the count. IDs follow creation order, so
        ''' inserting or reordering unit declarations makes the same ID map to a different unit.
        ''' </summary>
        Public Shared Function FromID(ID As Integer) As PhysicalUnit
            If (IDLookup.ContainsKey(ID)) Then
                Return IDLookup(ID)
            Else
                Return Nothing
            End If
        End Function

        Public Property Type As PhysicalUnitType
        Public Property ShortName As String
        Public Property LongName As String
        ''' <summary>
        ''' Assigned by the constructor and used as the IDLookup key; assigning the property later
        ''' does not move the unit to a new key.
        ''' </summary>
        Public Property ID As Integer

        ''' <summary>
        ''' Returns only the symbol, so anything that displays a unit through ToString shows
        ''' ShortName, never LongName.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ShortName
        End Function
        ''' <summary>
        ''' Maps a value expressed in the standard unit of this unit's type into this unit.
        ''' </summary>
        Public MustOverride Function FromStandard(value As Double) As Double
        ''' <summary>
        ''' Inverse of FromStandard; the two must round-trip for ConvertPhysicalUnit to give
        ''' consistent results in both directions.
        ''' </summary>
        Public MustOverride Function ToStandard(value As Double) As Double

        ''' <summary>
        ''' Runs before the derived constructor body, so the unit is registered while Type and both
        ''' names still hold their defaults; the subclass fills them in immediately afterwards.
        ''' Because the ID is assigned here, adding a unit anywhere in the module shifts the IDs of
        ''' every unit declared after it.
        ''' </summary>
        Public Sub New()
            Count += 1
            ID = Count
            IDLookup.Add(ID, Me)
        End Sub

    End Class
    ''' <summary>
    ''' Identity mapping that marks the reference unit of a quantity type, against which every other
    ''' unit of that type is defined. A type can have more than one standard unit when they are
    ''' numerically equal, for example KilogramsPerCubicMetre and GramsPerLitre. The class is
    ''' Private, so new units of this kind can only be declared inside this module.
    ''' </summary>
    Private Class StandardUnit : Inherits PhysicalUnit
        Public Overrides Function ToStandard(value As Double) As Double
            Return value
        End Function
        Public Overrides Function FromStandard(value As Double) As Double
            Return value
        End Function
        Public Sub New(_unitType As PhysicalUnitType, _shortName As String, _longName As String)
            Type = _unitType
            ShortName = _shortName
            LongName = _longName
        End Sub

    End Class
    ''' <summary>
    ''' Unit related to the standard by a pure scale. Multiplier is the number of this unit in one
    ''' standard unit, so FromStandard multiplies and ToStandard divides. For Kilopascals (1E-3),
    ''' 250 kPa to standard is 250 / 0.001 = 250000 Pa, and back is 250000 * 0.001 = 250. A
    ''' multiplier of zero would make ToStandard divide by zero.
    ''' </summary>
    Private Class MultiplicativeUnit : Inherits PhysicalUnit

        ''' <summary>
        ''' Private and set only in the constructor, so a unit's scale cannot change after creation.
        ''' </summary>
        Private Property Multiplier As Double
        Public Overrides Function FromStandard(value As Double) As Double
            Return value * Multiplier
        End Function
        Public Overrides Function ToStandard(value As Double) As Double
            Return value / Multiplier
        End Function
        Public Sub New(_type As PhysicalUnitType, _shortName As String, _longName As String, _multiplier As Double)
            Type = _type
            ShortName = _shortName
            LongName = _longName
            Multiplier = _multiplier
        End Sub

    End Class
    ''' <summary>
    ''' Unit with both a scale and a zero shift. Offset is expressed in standard units and is the
    ''' standard value at which this unit reads zero. Multiplier converts a difference in standard
    ''' units into this unit. FromStandard subtracts the offset before scaling and ToStandard scales
    ''' before adding it back, so the two remain exact inverses.
    ''' </summary>
    Private Class AffineUnit : Inherits PhysicalUnit

        Private Property Multiplier As Double
        Private Property Offset As Double
        ''' <summary>
        ''' With DegreesCelsius (multiplier 1, offset 273.15), 298.15 K becomes (298.15 - 273.15) *
        ''' 1 = 25 °C.
        ''' </summary>
        Public Overrides Function FromStandard(value As Double) As Double
            Return (value - Offset) * Multiplier
        End Function
        ''' <summary>
        ''' With KilopascalsGauge (multiplier 1E-3, offset 101325), 100 kPag becomes 100 / 0.001 +
        ''' 101325 = 201325 Pa absolute.
        ''' </summary>
        Public Overrides Function ToStandard(value As Double) As Double
            Return (value / Multiplier) + Offset
        End Function
        Public Sub New(_type As PhysicalUnitType, _shortName As String, _longName As String, _multiplier As Double, _offset As Double)
            Type = _type
            ShortName = _shortName
            LongName = _longName
            Multiplier = _multiplier
            Offset = _offset
        End Sub

    End Class
    
#End Region

#Region "Physical units"
    
    ''' <summary>
    ''' Only unit of the Dimensionless type declared here, and that type has no entry in either
    ''' lookup dictionary below.
    ''' </summary>
    Public DimensionlessOne As PhysicalUnit = New StandardUnit(PhysicalUnitType.Dimensionless, "", "")

    #Region "Pressure"
    
    ''' <summary>
    ''' Standard pressure unit. Every other pressure multiplier below is the number of that unit in
    ''' one pascal; Bars is 1E-5 because 1 Pa is 0.00001 bar.
    ''' </summary>
    Public Pascals As PhysicalUnit = New StandardUnit(PhysicalUnitType.Pressure, "Pa", "pascals")
    Public Kilopascals As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Pressure, "kPa", "kilopascals", 1.00E-03)
    Public Megapascals As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Pressure, "MPa", "megapascals", 1.00E-06)
    Public Millipascals As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Pressure, "mPa", "millipascals", 1.00E+03)
    Public Micropascals As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Pressure, "uPa", "micropascals", 1.00E+06)
    Public Nanopascals As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Pressure, "nPa", "nanopascals", 1.00E+09)
    Public Bars As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Pressure, "bar", "bars", 1.00E-05)
    Public Atmospheres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Pressure, "atm", "atmospheres", 9.869232667160129E-06)
    Public PoundsPerSquareInch As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Pressure, "psia", "pounds per square inch", 0.0001450377377302092)
    Public MillimetresOfMercury As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Pressure, "mmHg", "millimetres of mercury", 0.007500616827041697)
    Public CentimetresOfMercury As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Pressure, "cmHg", "centimetres of mercury", 0.0007500616827041698)
    ''' <summary>
    ''' Gauge units reuse the matching absolute multiplier and add an offset of 101325 Pa, so a
    ''' gauge reading of zero is 101325 Pa absolute. For example, 0 barg gives 0 / 1E-5 + 101325 =
    ''' 101325 Pa, which converts to Bars as 1.01325 bar.
    ''' </summary>
    Public KilopascalsGauge As PhysicalUnit = New AffineUnit(PhysicalUnitType.Pressure, "kPag", "kilopascals gauge", 1.00E-03, 101325)
    Public BarsGauge As PhysicalUnit = New AffineUnit(PhysicalUnitType.Pressure, "barg", "bars gauge", 1.00E-05, 101325)
    Public AtmospheresGauge As PhysicalUnit = New AffineUnit(PhysicalUnitType.Pressure, "atmg", "atmospheres gauge", 9.869232667160129E-06, 101325)
    Public PoundsPerSquareInchGauge As PhysicalUnit = New AffineUnit(PhysicalUnitType.Pressure, "psig", "pounds per square inch gauge", 0.0001450377377302092, 101325)

    ''' <summary>
    ''' Full pressure list returned by PhysicalUnitTypeUnitsLookup for the Pressure type. It must
    ''' come after the fields it names because of declaration-order initialisation.
    ''' </summary>
    Public PressureUnits As PhysicalUnit() = New PhysicalUnit() {
        Pascals, Kilopascals, Megapascals, Millipascals, Micropascals, Nanopascals, Bars, Atmospheres, PoundsPerSquareInch,
        MillimetresOfMercury, CentimetresOfMercury, KilopascalsGauge, BarsGauge, AtmospheresGauge, PoundsPerSquareInchGauge}
    
    #End Region

    #Region "Temperature"
    
    ''' <summary>
    ''' Standard temperature unit. The temperature units here convert absolute temperatures, so
    ''' their offsets apply; difference-based quantities use the reciprocal and per-degree units
    ''' further down instead.
    ''' </summary>
    Public Kelvin As PhysicalUnit = New StandardUnit(PhysicalUnitType.Temperature, "K", "kelvin")
    Public DegreesCelsius As PhysicalUnit = New AffineUnit(PhysicalUnitType.Temperature, "°C", "degrees Celsius", 1, 273.15)
    ''' <summary>
    ''' Multiplier 1.8 is degrees Fahrenheit per kelvin, and the offset is the kelvin value at which
    ''' this scale reads 0 °F. For example, 212 °F gives 212 / 1.8 + 255.3722 = 373.15 K.
    ''' </summary>
    Public DegreesFahrenheit As PhysicalUnit = New AffineUnit(PhysicalUnitType.Temperature, "°F", "degrees Fahrenheit", 1.8, 255.37222222222223)
    ''' <summary>
    ''' Rankine shares its zero with kelvin, so only a scale is needed: 300 K gives 300 * 1.8 = 540
    ''' °R.
    ''' </summary>
    Public DegreesRankine As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Temperature, "°R", "degrees Rankine", 1.8)
    
    Public TemperatureUnits As PhysicalUnit() = New PhysicalUnit() {
        Kelvin, DegreesCelsius, DegreesFahrenheit, DegreesRankine}
    
    #End Region

    #Region "Mass"
    
    ''' <summary>
    ''' Standard mass unit; each multiplier below is the number of that unit per kilogram, for
    ''' example Grams at 1000.
    ''' </summary>
    Public Kilograms As PhysicalUnit = New StandardUnit(PhysicalUnitType.Mass, "kg", "kilograms")
    Public Grams As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Mass, "g", "grams", 1000)
    Public MetricTons As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Mass, "t", "metric tons", 1.00E-03)
    Public Pounds As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Mass, "lb", "pounds", 2.2046226218487757)
    Public Ounces As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Mass, "oz", "ounces", 35.27396194958041)
    Public Slugs As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Mass, "slugs", "slugs", 0.06852176585679176)
    Public LongTons As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Mass, "lg tn", "long tons", 0.0009842065276110606)
    
    Public MassUnits As PhysicalUnit() = New PhysicalUnit() {
        Kilograms, Grams, MetricTons, Pounds, Ounces, Slugs, LongTons}
    
    #End Region

    #Region "Molar unit"
    
    ''' <summary>
    ''' Standard amount unit. The PoundMoles multiplier equals the Pounds multiplier divided by
    ''' 1000, because a mole counts a mass in grams where a pound-mole counts it in pounds.
    ''' </summary>
    Public Moles As PhysicalUnit = New StandardUnit(PhysicalUnitType.Moles, "mol", "moles")
    Public Millimoles As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Moles, "mmol", "millimoles", 1000)
    Public Kilomoles As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Moles, "kmol", "kilomoles", 1.00E-03)
    Public PoundMoles As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Moles, "lbmol", "pound-moles", 0.002204622621848776)
    
    Public MolesUnits As PhysicalUnit() = New PhysicalUnit() {
        Moles, Millimoles, Kilomoles, PoundMoles}
    
    #End Region

    #Region "Length"
    
    ''' <summary>
    ''' Standard length unit; the area, volume and velocity multipliers further down are built from
    ''' these length factors.
    ''' </summary>
    Public Metres As PhysicalUnit = New StandardUnit(PhysicalUnitType.Length, "m", "metres")
    Public Kilometres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Length, "km", "kilometres", 1.00E-03)
    Public Centimetres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Length, "cm", "centimetres", 100)
    Public Millimetres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Length, "mm", "millimetres", 1000)
    Public Micrometres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Length, "um", "micrometres", 1.00E+06)
    Public Nanometres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Length, "nm", "nanometres", 1.00E+09)
    Public Angstroms As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Length, "Å", "angstroms", 1.00E+10)
    Public Inches As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Length, "in", "inches", 39.37007874015748)
    Public Feet As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Length, "ft", "feet", 3.2808398950131235)
    Public Yards As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Length, "yd", "yards", 1.0936132983377078)
    Public Miles As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Length, "mi", "miles", 0.0006213711922373339)
    
    Public LengthUnits As PhysicalUnit() = New PhysicalUnit() {
        Metres, Kilometres, Centimetres, Millimetres, Micrometres, Nanometres, Angstroms, Inches, Feet, Yards, Miles}
    
    #End Region

    #Region "Time"
    
    ''' <summary>
    ''' Standard time unit. Fractional multipliers are written as divisions; for Minutes at 1/60,
    ''' 120 s gives 120 * (1/60) = 2 min. The Years multiplier equals 1/31536000, a 365-day year,
    ''' the same year length used by MetricTonsPerYear.
    ''' </summary>
    Public Seconds As PhysicalUnit = New StandardUnit(PhysicalUnitType.Time, "s", "seconds")
    Public Minutes As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Time, "min", "minutes", 1 / 60)
    Public Hours As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Time, "hr", "hours", 1 / 3600)
    Public Days As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Time, "days", "days", 1 / 86400)
    Public Years As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Time, "yr", "years", 3.1709791983764586E-08)
    
    Public TimeUnits As PhysicalUnit() = New PhysicalUnit() {
        Seconds, Minutes, Hours, Days, Years}
    
    #End Region

    #Region "Area"
    
    ''' <summary>
    ''' Area multipliers are squares of the matching length multipliers; for example,
    ''' SquareCentimetres is 10000 = 100 squared.
    ''' </summary>
    Public SquareMetres As PhysicalUnit = New StandardUnit(PhysicalUnitType.Area, "m²", "square metres")
    Public SquareCentimetres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Area, "cm²", "square centimetres", 10000)
    Public SquareMillimetres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Area, "mm²", "square millimetres", 1.00E+06)
    Public SquareInches As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Area, "in²", "square inches", 1550.0031000062)
    Public SquareFeet As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Area, "ft²", "square feet", 10.763910416709722)
    Public SquareYards As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Area, "yd²", "square yards", 1.1959900463010802)
    
    Public AreaUnits As PhysicalUnit() = New PhysicalUnit() {
        SquareMetres, SquareCentimetres, SquareMillimetres, SquareInches, SquareFeet, SquareYards}
    
    #End Region

    #Region "Volume"
    
    ''' <summary>
    ''' Standard volume unit. Litres is 1000 and Millilitres is 1E6 per cubic metre, and the cubic
    ''' imperial units are cubes of the matching length multipliers.
    ''' </summary>
    Public CubicMetres As PhysicalUnit = New StandardUnit(PhysicalUnitType.Volume, "m³", "cubic metres")
    Public CubicCentimetres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Volume, "cm³", "cubic centimetres", 1.00E+06)
    Public Litres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Volume, "L", "litres", 1000)
    Public Millilitres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Volume, "mL", "millilitres", 1.00E+06)
    Public Microlitres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Volume, "uL", "microlitres", 1.00E+09)
    Public Nanolitres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Volume, "nL", "microlitres", 1.00E+12)
    Public CubicInches As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Volume, "in³", "cubic inches", 61023.74409473228)
    Public CubicFeet As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Volume, "ft³", "cubic feet", 35.31466672148859)
    Public CubicYards As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Volume, "yd³", "cubic yards", 1.3079506193143922)
    Public BarrelsOfOil As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Volume, "bbl", "barrels of oil", 6.289810770432105)
    Public USLiquidGallons As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Volume, "gal", "US liquid gallons", 264.1720523581484)
    Public UKFluidGallons As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Volume, "UK gal", "UK fluid gallons", 219.96924829908778)
    
    Public VolumeUnits As PhysicalUnit() = New PhysicalUnit() {
        CubicMetres, CubicCentimetres, Litres, Millilitres, Microlitres, Nanolitres,
        CubicInches, CubicFeet, CubicYards, BarrelsOfOil, USLiquidGallons, UKFluidGallons}
    
    #End Region
    
    #Region "Molar mass"

    ''' <summary>
    ''' Standard molar mass unit. ConvertDensity treats molar masses as grams per mole, which is why
    ''' it routes mass densities through GramsPerCubicMetre.
    ''' </summary>
    Public GramsPerMole As PhysicalUnit = New StandardUnit(PhysicalUnitType.MolarMass, "g mol⁻¹", "grams per mole")

    Public MolarMassUnits As PhysicalUnit() = New PhysicalUnit() {
        GramsPerMole}

    #End Region

    #Region "Molar volume"

    ''' <summary>
    ''' Sole molar volume unit declared here, so conversions within this type return the input
    ''' unchanged.
    ''' </summary>
    Public CubicMetresPerMole As PhysicalUnit = New StandardUnit(PhysicalUnitType.MolarVolume, "m³ mol⁻¹", "cubic metres per mole")

    Public MolarVolumeUnits As PhysicalUnit() = New PhysicalUnit() {
        CubicMetresPerMole}

    #End Region

    #Region "Dimensionless"
    
    #Region "Composition"
    
    ''' <summary>
    ''' All composition units are StandardUnit, so converting kg/kg to lb/lb, or mol/mol to
    ''' lbmol/lbmol, leaves the fraction unchanged. Switching between mass and molar basis needs
    ''' ConvertComposition instead.
    ''' </summary>
    Public KilogramsPerKilogram As PhysicalUnit = New StandardUnit(PhysicalUnitType.MassComposition, "kg kg⁻¹", "kilograms per kilogram")
    Public PoundsPerPound As PhysicalUnit = New StandardUnit(PhysicalUnitType.MassComposition, "lb lb⁻¹", "pounds per pound")
    
    Public MassCompositionUnits As PhysicalUnit() = New PhysicalUnit() {
        KilogramsPerKilogram, PoundsPerPound}
    
    Public MolesPerMole As PhysicalUnit = New StandardUnit(PhysicalUnitType.MolarComposition, "mol mol⁻¹", "moles per mole")
    Public PoundMolesPerPoundMole As PhysicalUnit = New StandardUnit(PhysicalUnitType.MolarComposition, "lbmol lbmol⁻¹", "pound-moles per pound-mole")
    
    Public MolarCompositionUnits As PhysicalUnit() = New PhysicalUnit() {
        MolesPerMole, PoundMolesPerPoundMole}
    
    #End Region

    #End Region

    #Region "Density"
    
    #Region "Mass density"
    
    ''' <summary>
    ''' KilogramsPerCubicMetre and GramsPerLitre are both standard because 1 kg/m³ equals 1 g/L.
    ''' </summary>
    Public KilogramsPerCubicMetre As PhysicalUnit = New StandardUnit(PhysicalUnitType.MassDensity, "kg m⁻³", "kilograms per cubic metre")
    Public GramsPerLitre As PhysicalUnit = New StandardUnit(PhysicalUnitType.MassDensity, "g L⁻¹", "grams per litre")
    Public KilogramsPerLitre As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassDensity, "kg L⁻¹", "kilograms per litre", 1.00E-03)
    ''' <summary>
    ''' Not in MassDensityUnits, but ConvertDensity uses it as an intermediate unit: a value in
    ''' grams per cubic metre divided by a molar mass in grams per mole gives moles per cubic metre.
    ''' </summary>
    Public GramsPerCubicMetre As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassDensity, "g m⁻³", "grams per cubic metre", 1000)
    Public GramsPerCubicCentimetre As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassDensity, "g cm⁻³", "grams per cubic centimetre", 1.00E-03)
    Public PoundsPerCubicFoot As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassDensity, "lb ft⁻³", "pounds per cubic foot", 0.06242796057614461)
    
    Public MassDensityUnits As PhysicalUnit() = New PhysicalUnit() {
        KilogramsPerCubicMetre, GramsPerLitre, KilogramsPerLitre, GramsPerCubicCentimetre, PoundsPerCubicFoot}
    
    #End Region

    #Region "Molar density"
    
    ''' <summary>
    ''' Standard molar density unit and the other intermediate unit that ConvertDensity passes
    ''' through.
    ''' </summary>
    Public MolesPerCubicMetre As PhysicalUnit = New StandardUnit(PhysicalUnitType.MolarDensity, "mol m⁻³", "moles per cubic metre")
    Public MolesPerCubicCentimetre As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarDensity, "mol cm⁻³", "moles per cubic centimetre", 1.00E-06)
    Public MolesPerLitre As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarDensity, "mol L⁻¹", "moles per litre", 1.00E-03)
    Public KilomolesPerCubicMetre As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarDensity, "kmol m⁻³", "kilomoles per cubic metre", 1.00E-03)
    Public PoundMolesPerCubicFoot As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarDensity, "lbmol ft⁻³", "pound-moles per cubic foot", 6.242796057614462E-05)
    ''' <summary>
    ''' 0.028316846592 is the volume of one cubic foot in cubic metres, so 1 mol/m³ equals that many
    ''' mol/ft³.
    ''' </summary>
    Public MolesPerCubicFoot As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarDensity, "mol ft⁻³", "moles per cubic foot", 0.028316846592)
    
    Public MolarDensityUnits As PhysicalUnit() = New PhysicalUnit() {
        MolesPerCubicMetre, MolesPerCubicCentimetre, MolesPerLitre, KilomolesPerCubicMetre, PoundMolesPerCubicFoot, MolesPerCubicFoot}
    
    #End Region

    #End Region

    #Region "Dynamics"
    
    #Region "Velocity"
    
    ''' <summary>
    ''' Velocity multipliers combine length and time factors; KilometresPerHour at 3.6 is 1E-3 km
    ''' per metre times 3600 s per hour.
    ''' </summary>
    Public MetresPerSecond As PhysicalUnit = New StandardUnit(PhysicalUnitType.Velocity, "m s⁻¹", "metres per second")
    Public CentimetresPerSecond As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Velocity, "cm s⁻¹", "centimetres per second", 100)
    Public MillimetresPerSecond As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Velocity, "mm s⁻¹", "millimetres per second", 1000)
    Public KilometresPerHour As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Velocity, "km h⁻¹", "kilometres per hour", 3.6)
    Public FeetPerSecond As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Velocity, "ft s⁻¹", "feet per second", 3.2808398950131235)
    Public FeetPerMinute As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Velocity, "ft min⁻¹", "feet per minute", 196.8503937007874)
    Public MilesPerHour As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Velocity, "mi h⁻¹", "miles per hour", 2.2369362920544025)
    
    Public VelocityUnits As PhysicalUnit() = New PhysicalUnit() {
        MetresPerSecond, CentimetresPerSecond, MillimetresPerSecond, KilometresPerHour, FeetPerSecond, FeetPerMinute, MilesPerHour}
    
    #End Region

    #Region "Mass flow rate"
    
    ''' <summary>
    ''' Standard mass flow unit. MetricTonsPerDay at 86.4 is 86400 s per day times 1E-3 t per kg,
    ''' and MetricTonsPerYear at 31536 is that rate over a 365-day year.
    ''' </summary>
    Public KilogramsPerSecond As PhysicalUnit = New StandardUnit(PhysicalUnitType.MassFlowRate, "kg s⁻¹", "kilograms per second")
    Public GramsPerSecond As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassFlowRate, "g s⁻¹", "grams per second", 1000)
    Public KilogramsPerHour As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassFlowRate, "kg h⁻¹", "kilograms per hour", 3600)
    Public MetricTonsPerDay As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassFlowRate, "t day⁻¹", "metric tons per day", 86.4)
    Public MetricTonsPerYear As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassFlowRate, "t yr⁻¹", "metric tons per year", 31536)
    Public OuncesPerSecond As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassFlowRate, "oz s⁻¹", "ounces per second", 35.27396194958041)
    Public PoundsPerSecond As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassFlowRate, "lb s⁻¹", "pounds per second", 2.2046226218487757)
    Public PoundsPerHour As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassFlowRate, "lb h⁻¹", "pounds per hour", 7936.6414386555925)
    Public PoundsPerDay As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassFlowRate, "lb day⁻¹", "pounds per day", 190479.39452773423)
    Public LongTonsPerDay As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassFlowRate, "lg tn day⁻¹", "long tons per day", 85.03544398559563)
    Public LongTonsPerYear As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassFlowRate, "lg tn yr⁻¹", "long tons per year", 31037.937054742408)
    
    Public MassFlowRateUnits As PhysicalUnit() = New PhysicalUnit() {
        KilogramsPerSecond, GramsPerSecond, KilogramsPerHour, MetricTonsPerDay, MetricTonsPerYear,
        OuncesPerSecond, PoundsPerSecond, PoundsPerHour, PoundsPerDay, LongTonsPerDay, LongTonsPerYear}
    
    #End Region

    #Region "Molar flow rate"
    
    ''' <summary>
    ''' Standard molar flow unit, following the same pattern; KilomolesPerHour at 3.6 is 3600 s per
    ''' hour times 1E-3 kmol per mol.
    ''' </summary>
    Public MolesPerSecond As PhysicalUnit = New StandardUnit(PhysicalUnitType.MolarFlowRate, "mol s⁻¹", "moles per second")
    Public KilomolesPerSecond As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarFlowRate, "kmol s⁻¹", "kilomoles per second", 1.00E-03)
    Public KilomolesPerHour As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarFlowRate, "kmol h⁻¹", "kilomoles per hour", 3.6)
    Public KilomolesPerDay As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarFlowRate, "kmol day⁻¹", "kilomoles per day", 86.4)
    Public PoundMolesPerSecond As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarFlowRate, "lbmol s⁻¹", "pound-moles per second", 0.002204622621848776)
    Public PoundMolesPerHour As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarFlowRate, "lbmol h⁻¹", "pound-moles per hour", 7.936641438655593)
    Public PoundMolesPerDay As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarFlowRate, "lbmol day⁻¹", "pound-moles per day", 190.47939452773423)
    
    Public MolarFlowRateUnits As PhysicalUnit() = New PhysicalUnit() {
        MolesPerSecond, KilomolesPerSecond, KilomolesPerHour, KilomolesPerDay,
        PoundMolesPerSecond, PoundMolesPerHour, PoundMolesPerDay}
    
    #End Region

    #End Region

    #Region "Heat transfer"
    
    #Region "Heat transfer coefficient"
    
    ''' <summary>
    ''' The per-kelvin and per-degree-Celsius units are both standard because a temperature
    ''' difference of 1 K equals 1 °C. For the same reason the Rankine and Fahrenheit BTU variants
    ''' share one multiplier. The Celsius and Fahrenheit offsets play no part in these
    ''' difference-based units.
    ''' </summary>
    Public WattsPerSquareMetrePerKelvin As PhysicalUnit = New StandardUnit(PhysicalUnitType.HeatTransferCoefficient, "W m⁻² K⁻¹", "watts per square metre per kelvin")
    Public WattsPerSquareMetrePerDegreeCelsius As PhysicalUnit = New StandardUnit(PhysicalUnitType.HeatTransferCoefficient, "W m⁻² °C⁻¹", "watts per square metre per degree Celsius")
    Public BritishThermalUnitsPerHourPerSquareFootPerDegreeRankine As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.HeatTransferCoefficient, "BTU h⁻¹ ft⁻² °R⁻¹", "British thermal units per hour per square foot per degree Rankine", 0.17611018368230585)
    Public BritishThermalUnitsPerHourPerSquareFootPerDegreeFahrenheit As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.HeatTransferCoefficient, "BTU h⁻¹ ft⁻² °F⁻¹", "British thermal units per hour per square foot per degree Fahrenheit", 0.17611018368230585)
    
    Public HeatTransferCoefficientUnits As PhysicalUnit() = New PhysicalUnit() {
        WattsPerSquareMetrePerKelvin, WattsPerSquareMetrePerDegreeCelsius, BritishThermalUnitsPerHourPerSquareFootPerDegreeRankine, BritishThermalUnitsPerHourPerSquareFootPerDegreeFahrenheit}
    
    #End Region

    #Region "Thermal conductivity"
    
    ''' <summary>
    ''' As with heat transfer coefficients, the kelvin and Celsius variants are both standard and
    ''' the Rankine and Fahrenheit variants share one multiplier.
    ''' </summary>
    Public WattsPerMetrePerKelvin As PhysicalUnit = New StandardUnit(PhysicalUnitType.ThermalConductivity, "W m⁻¹ K⁻¹", "watts per metre per kelvin")
    Public WattsPerMetrePerDegreeCelsius As PhysicalUnit = New StandardUnit(PhysicalUnitType.ThermalConductivity, "W m⁻¹ °C⁻¹", "watts per metre per degree Celsius")
    Public BritishThermalUnitInchesPerHourPerSquareFootPerDegreeRankine As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.ThermalConductivity, "BTU in h⁻¹ ft⁻² °R⁻¹", "British thermal unit inches per hour per square foot per degree Rankine", 6.933471798515978)
    Public BritishThermalUnitInchesPerHourPerSquareFootPerDegreeFahrenheit As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.ThermalConductivity, "BTU in h⁻¹ ft⁻² °F⁻¹", "British thermal unit inches per hour per square foot per degree Fahrenheit", 6.933471798515978)
    
    Public ThermalConductivityUnits As PhysicalUnit() = New PhysicalUnit() {
        WattsPerMetrePerKelvin, WattsPerMetrePerDegreeCelsius, BritishThermalUnitInchesPerHourPerSquareFootPerDegreeRankine, BritishThermalUnitInchesPerHourPerSquareFootPerDegreeFahrenheit}
    
    #End Region

    #Region "Viscosity"
    
    ''' <summary>
    ''' PascalSeconds and KilogramsPerMetrePerSecond are both standard because they are the same
    ''' dimension. Poise (10) and Centipoise (1000) are counts per pascal second.
    ''' </summary>
    Public PascalSeconds As PhysicalUnit = New StandardUnit(PhysicalUnitType.Viscosity, "Pa s", "pascal seconds")
    Public KilogramsPerMetrePerSecond As PhysicalUnit = New StandardUnit(PhysicalUnitType.Viscosity, "kg m⁻¹ s⁻¹", "kilograms per metre per second")
    Public MillipascalSeconds As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Viscosity, "mPa s", "millipascal seconds", 1000)
    Public MicropascalSeconds As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Viscosity, "uPa s", "micropascal seconds", 1.00E+06)
    Public NanopascalSeconds As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Viscosity, "nPa s", "micropascal seconds", 1.00E+09)
    Public Poise As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Viscosity, "P", "poise", 10)
    Public Centipoise As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Viscosity, "cP", "centipoise", 1000)
    Public PoundsPerFootPerHour As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Viscosity, "lb ft⁻¹ h⁻¹", "pounds per foot per hour", 2419.088310502225)
    Public PoundsPerFootPerSecond As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Viscosity, "lb ft⁻¹ s⁻¹", "pounds per foot per second", 0.6719689751395068)
    
    Public ViscosityUnits As PhysicalUnit() = New PhysicalUnit() {
        PascalSeconds, KilogramsPerMetrePerSecond, MillipascalSeconds, MicropascalSeconds, NanopascalSeconds,
        Poise, Centipoise, PoundsPerFootPerHour, PoundsPerFootPerSecond}
    
    #End Region
    
    #End Region

    #Region "Thermodynamic units"
    
    #Region "Energy"
    
    #Region "Heat"
    
    ''' <summary>
    ''' Standard energy unit. The BTU multiplier here reappears unchanged in the per-mole and
    ''' per-kilogram BTU units below, because only the energy part differs from their standards.
    ''' </summary>
    Public Joules As PhysicalUnit = New StandardUnit(PhysicalUnitType.Heat, "J", "joules")
    Public Kilojoules As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Heat, "kJ", "kilojoules", 1.00E-03)
    Public BritishThermalUnits As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Heat, "BTU", "British thermal units", 0.0009478171203133172)
    Public Calories As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Heat, "cal", "calories", 0.2390057361376673)
    
    Public HeatUnits As PhysicalUnit() = New PhysicalUnit() {
        Joules, Kilojoules, BritishThermalUnits, Calories}
    
    #End Region
    
    #Region "Heat flow rate"
    
    ''' <summary>
    ''' Standard power unit; Kilowatts at 1E-3 follows the same scaling as Kilojoules.
    ''' </summary>
    Public Watts As PhysicalUnit = New StandardUnit(PhysicalUnitType.HeatFlowRate, "W", "watts")
    Public Kilowatts As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.HeatFlowRate, "kW", "kilowatts", 1.00E-03)
    Public BritishThermalUnitsPerHour As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.HeatFlowRate, "BTU h⁻¹", "British thermal units per hour", 3.4121416331279417)

    Public HeatFlowRateUnits As PhysicalUnit() = New PhysicalUnit() {
        Watts, Kilowatts, BritishThermalUnitsPerHour}

    #End Region

    #End Region
    
    #Region "Heat capacity"
    
    #Region "Heat capacity"
    
    ''' <summary>
    ''' Only HeatCapacity unit declared here, and the unit BoltzmannConstant is expressed in.
    ''' </summary>
    Public JoulesPerKelvin As PhysicalUnit = New StandardUnit(PhysicalUnitType.HeatCapacity, "J K⁻¹", "joules per kelvin")
    
    Public HeatCapacityUnits As PhysicalUnit() = New PhysicalUnit() {
        JoulesPerKelvin}
    
    #End Region
    
    #Region "Molar heat capacity"
    
    ''' <summary>
    ''' Standard molar heat capacity unit. The per-degree-Fahrenheit units treat one degree as a
    ''' temperature difference of 1/1.8 K, with no offset.
    ''' </summary>
    Public JoulesPerMolePerKelvin As PhysicalUnit = New StandardUnit(PhysicalUnitType.MolarHeatCapacity, "J mol⁻¹ K⁻¹", "joules per mole per kelvin")
    Public KilojoulesPerMolePerKelvin As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarHeatCapacity, "kJ mol⁻¹ K⁻¹", "kilojoules per mole per kelvin", 1.00E-03)
    Public CaloriesPerMolePerDegreeFahrenheit As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarHeatCapacity, "cal mol⁻¹ °F⁻¹", "calories per mole per degree Fahrenheit", 0.13278096452092628)
    Public BritishThermalUnitsPerMolePerDegreeFahrenheit As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarHeatCapacity, "BTU mol⁻¹ °F⁻¹", "British thermal units per mole per degree Fahrenheit", 0.0005265650668407317)
    Public BritishThermalUnitsPerPoundMolePerDegreeFahrenheit As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarHeatCapacity, "BTU lbmol⁻¹ °F⁻¹", "British thermal units per pound-mole per degree Fahrenheit", 0.23884589662749595)
    
    Public MolarHeatCapacityUnits As PhysicalUnit() = New PhysicalUnit() {
        JoulesPerMolePerKelvin, KilojoulesPerMolePerKelvin, CaloriesPerMolePerDegreeFahrenheit,
        BritishThermalUnitsPerMolePerDegreeFahrenheit, BritishThermalUnitsPerPoundMolePerDegreeFahrenheit}
    
    #End Region
    
    #Region "Mass heat capacity"
    
    ''' <summary>
    ''' Standard mass heat capacity unit. BTU per pound per °F is 1/1000 of the BTU per pound-mole
    ''' per °F multiplier, because this standard is per kilogram while the molar standard is per
    ''' mole.
    ''' </summary>
    Public JoulesPerKilogramPerKelvin As PhysicalUnit = New StandardUnit(PhysicalUnitType.MassHeatCapacity, "J kg⁻¹ K⁻¹", "joules per kilogram per kelvin")
    Public KilojoulesPerKilogramPerKelvin As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassHeatCapacity, "kJ kg⁻¹ K⁻¹", "kilojoules per kilogram per kelvin", 1.00E-03)
    Public BritishThermalUnitsPerPoundPerDegreeFahrenheit As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassHeatCapacity, "BTU lb⁻¹ °F⁻¹", "British thermal units per pound per degree Fahrenheit", 0.00023884589662749594)
    Public BritishThermalUnitsPerKilogramPerDegreeFahrenheit As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassHeatCapacity, "BTU kg⁻¹ °F⁻¹", "British thermal units per kilogram per degree Fahrenheit", 0.0005265650668407317)
    
    Public MassHeatCapacityUnits As PhysicalUnit() = New PhysicalUnit() {
        JoulesPerKilogramPerKelvin, KilojoulesPerKilogramPerKelvin, BritishThermalUnitsPerPoundPerDegreeFahrenheit,
        BritishThermalUnitsPerKilogramPerDegreeFahrenheit}
    
    #End Region

    #End Region

    #Region "Energy"
    
    #Region "Specific energy"
    
    ''' <summary>
    ''' Standard molar specific energy unit; BritishThermalUnitsPerMole reuses the joule-to-BTU
    ''' multiplier because only the energy part changes.
    ''' </summary>
    Public JoulesPerMole As PhysicalUnit = New StandardUnit(PhysicalUnitType.MolarSpecificEnergy, "J mol⁻¹", "joules per mole")
    Public KilojoulesPerMole As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarSpecificEnergy, "kJ mol⁻¹", "kilojoules per mole", 1.00E-03)
    Public MegajoulesPerMole As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarSpecificEnergy, "MJ mol⁻¹", "megajoules per mole", 1.00E-06)
    Public BritishThermalUnitsPerMole As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarSpecificEnergy, "BTU mol⁻¹", "British thermal units per mole", 0.0009478171203133172)
    Public BritishThermalUnitsPerPoundMole As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MolarSpecificEnergy, "BTU lbmol⁻¹", "British thermal units per pound-mole", 0.4299226139294927)
    
    Public MolarSpecificEnergyUnits As PhysicalUnit() = New PhysicalUnit() {
        JoulesPerMole, KilojoulesPerMole, BritishThermalUnitsPerMole, BritishThermalUnitsPerPoundMole}
    
    ''' <summary>
    ''' Standard mass specific energy unit; JoulesPerGram and KilojoulesPerKilogram share 1E-3
    ''' because 1 J/kg equals 0.001 J/g and 0.001 kJ/kg.
    ''' </summary>
    Public JoulesPerKilogram As PhysicalUnit = New StandardUnit(PhysicalUnitType.MassSpecificEnergy, "J kg⁻¹", "joules per kilogram")
    Public KilojoulesPerKilogram As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassSpecificEnergy, "kJ kg⁻¹", "kilojoules per kilogram", 1.00E-03)
    Public JoulesPerGram As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassSpecificEnergy, "J g⁻¹", "joules per gram", 1.00E-03)
    Public BritishThermalUnitsPerKilogram As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassSpecificEnergy, "BTU kg⁻¹", "British thermal units per kilogram", 0.0009478171203133172)
    Public BritishThermalUnitsPerPound As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.MassSpecificEnergy, "BTU lb⁻¹", "British thermal units per pound", 0.0004299226139294927)

    Public MassSpecificEnergyUnits As PhysicalUnit() = New PhysicalUnit() {
        JoulesPerKilogram, KilojoulesPerKilogram, JoulesPerGram, BritishThermalUnitsPerKilogram,
        BritishThermalUnitsPerPound}

    ''' <summary>
    ''' Standard energy density unit; neither lookup dictionary below has an entry for this type.
    ''' </summary>
    Public JoulesPerCubicMetre As PhysicalUnit = New StandardUnit(PhysicalUnitType.EnergyDensity, "J m⁻³", "joules per cubic metre")
    Public KilojoulesPerCubicMetre As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.EnergyDensity, "kJ m⁻³", "kilojoules per cubic metre", 1.00E-03)
    Public MegajoulesPerCubicMetre As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.EnergyDensity, "MJ m⁻³", "megajoules per cubic metre", 1.00E-06)
    
    Public EnergyDensityUnits As PhysicalUnit() = New PhysicalUnit() {
        JoulesPerCubicMetre, KilojoulesPerCubicMetre, MegajoulesPerCubicMetre}
    
    #Region "Miscellaneous"
    
    #Region "Joule-Thomson coefficient"
    
    ''' <summary>
    ''' Standard Joule-Thomson unit. Per-pressure multipliers grow with the pressure unit: 1 K/Pa
    ''' equals 1000 K/kPa, so KelvinPerKilopascal is 1000.
    ''' </summary>
    Public KelvinPerPascal As PhysicalUnit = New StandardUnit(PhysicalUnitType.JouleThomsonCoefficient, "K Pa⁻¹", "kelvin per pascal")
    Public KelvinPerKilopascal As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.JouleThomsonCoefficient, "K kPa⁻¹", "kelvin per kilopascal", 1000)
    Public KelvinPerMegapascal As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.JouleThomsonCoefficient, "K MPa⁻¹", "kelvin per megapascal", 1.00E+06)
    Public KelvinPerBar As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.JouleThomsonCoefficient, "K bar⁻¹", "kelvin per bar", 1.00E+05)
    
    Public JouleThomsonCoefficientUnits As PhysicalUnit() = New PhysicalUnit() {
        KelvinPerPascal, KelvinPerKilopascal, KelvinPerMegapascal, KelvinPerBar}
    
    #End Region
    
    #Region "Compressibility"
    
    ''' <summary>
    ''' Reciprocal pressure multipliers are the inverses of the pressure multipliers;
    ''' ReciprocalAtmospheres at 101325 equals 1 / 9.869232667160129E-06.
    ''' </summary>
    Public ReciprocalPascals As PhysicalUnit = New StandardUnit(PhysicalUnitType.Compressibility, "Pa⁻¹", "reciprocal pascals")
    Public ReciprocalKilopascals As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Compressibility, "kPa⁻¹", "reciprocal kilopascals", 1000)
    Public ReciprocalMegapascals As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Compressibility, "MPa⁻¹", "reciprocal megapascals", 1.00E+06)
    Public ReciprocalMillipascals As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Compressibility, "mPa⁻¹", "reciprocal millipascals", 1.00E-03)
    Public ReciprocalMicropascals As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Compressibility, "uPa⁻¹", "reciprocal micropascals", 1.00E-06)
    Public ReciprocalNanopascals As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Compressibility, "nPa⁻¹", "reciprocal nanopascals", 1.00E-09)
    Public ReciprocalBars As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Compressibility, "bar⁻¹", "reciprocal bars", 100000)
    Public ReciprocalAtmospheres As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Compressibility, "atm⁻¹", "reciprocal atmospheres", 101325)
    Public ReciprocalPoundsPerSquareInch As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Compressibility, "psia⁻¹", "reciprocal pounds per square inch", 6894.757293168362)
    Public ReciprocalMillimetresOfMercury As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Compressibility, "mmHg⁻¹", "reciprocal millimetres of mercury", 133.32236842105263)
    Public ReciprocalCentimetresOfMercury As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.Compressibility, "cmHg⁻¹", "reciprocal centimetres of mercury", 1333.2236842105262)
    
    Public CompressibilityUnits As PhysicalUnit() = New PhysicalUnit() {
        ReciprocalPascals, ReciprocalKilopascals, ReciprocalMegapascals, ReciprocalMillipascals,
        ReciprocalMicropascals, ReciprocalNanopascals, ReciprocalBars, ReciprocalAtmospheres, ReciprocalPoundsPerSquareInch,
        ReciprocalMillimetresOfMercury, ReciprocalCentimetresOfMercury}

    #End Region

    #Region "Coefficient of thermal expansion"

    ''' <summary>
    ''' Per-degree-Fahrenheit and per-Rankine coefficients are 1/1.8 of the per-kelvin value because
    ''' one of those degrees is 1/1.8 K; Celsius degrees equal kelvin, hence multiplier 1.
    ''' </summary>
    Public ReciprocalKelvinDifference As PhysicalUnit = New StandardUnit(PhysicalUnitType.CoefficientOfThermalExpansion, "K⁻¹", "reciprocal kelvin difference")
    Public ReciprocalDegreesCelsiusDifference As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.CoefficientOfThermalExpansion, "°C⁻¹", "reciprocal degrees Celsius difference", 1)
    Public ReciprocalDegreesFahrenheitDifference As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.CoefficientOfThermalExpansion, "°F⁻¹", "reciprocal degrees Fahrenheit difference", 0.5555555555555556)
    Public ReciprocalDegreesRankineDifference As PhysicalUnit = New MultiplicativeUnit(PhysicalUnitType.CoefficientOfThermalExpansion, "°R⁻¹", "reciprocal degrees Rankine difference", 0.5555555555555556)

    Public CoefficientOfThermalExpansionUnits As PhysicalUnit() = New PhysicalUnit() {
        ReciprocalKelvinDifference, ReciprocalDegreesCelsiusDifference, ReciprocalDegreesFahrenheitDifference, ReciprocalDegreesRankineDifference}

    #End Region

    #End Region

    #End Region

    #End Region

    #End Region

#End Region

#Region "Physical unit sets"

    ''' <summary>
    ''' Groups the units chosen for six quantities: pressure, temperature, density, composition,
    ''' heat capacity and enthalpy. Density, composition, heat capacity and enthalpy each accept
    ''' either a mass-based or a molar-based unit, so a set also records which basis is in use for
    ''' each. Like units, every set registers itself in its own ID table when constructed.
    ''' </summary>
    Public Class PhysicalUnitSet
        
        #Region "Instance members"

        ''' <summary>
        ''' The six unit properties have public setters with no type check, unlike the constructor;
        ''' ChangeTo is the route that places a unit in the slot matching its type.
        ''' </summary>
        Public Property Pressure As PhysicalUnit
        Public Property Temperature As PhysicalUnit
        Public Property Density As PhysicalUnit
        Public Property Composition As PhysicalUnit
        Public Property HeatCapacity As PhysicalUnit
        Public Property Enthalpy As PhysicalUnit
        ''' <summary>
        ''' Display text returned by ToString; it is Nothing for clones and for sets built without a
        ''' label.
        ''' </summary>
        Public Property Label As String

        #End Region

        #Region "Enumeration, ID lookup"

        ''' <summary>
        ''' Separate counter from PhysicalUnit's, so set IDs and unit IDs both start at 1 and
        ''' overlap; an ID is only meaningful with the matching FromID.
        ''' </summary>
        Private Shared Count As Integer = 0

        ''' <summary>
        ''' Every set, including each clone, is added here and never removed.
        ''' </summary>
        Private Shared ReadOnly IDLookup As New Dictionary(Of Integer, PhysicalUnitSet)

        ''' <summary>
        ''' Returns the set with this ID, or Nothing when none was created with it.
        ''' </summary>
        Public Shared Function FromID(ID As Integer) As PhysicalUnitSet
            If (IDLookup.ContainsKey(ID)) Then
                Return IDLookup(ID)
            Else
                Return Nothing
            End If
        End Function
        Public Property ID As Integer

        #End Region

        #Region "Constructor"

        ''' <summary>
        ''' All six types are checked before any property is assigned or ID allocated, so a rejected
        ''' combination throws without registering a set or using up an ID. Passing Nothing for any
        ''' unit fails when its Type is read.
        ''' </summary>
        Public Sub New(_pressure As PhysicalUnit, _temperature As PhysicalUnit,
                       _density As PhysicalUnit, _composition As PhysicalUnit,
                       _heatCapacity As PhysicalUnit, _enthalpy As PhysicalUnit,
                       Optional _label As String = Nothing)
            If _pressure.Type <> PhysicalUnitType.Pressure Then Throw New Exception("invalid pressure unit")
            If _temperature.Type <> PhysicalUnitType.Temperature Then Throw New Exception("invalid temperature unit")
            If _density.Type <> PhysicalUnitType.MassDensity And _density.Type <> PhysicalUnitType.MolarDensity Then Throw New Exception("invalid density unit")
            If _composition.Type <> PhysicalUnitType.MassComposition And _composition.Type <> PhysicalUnitType.MolarComposition Then Throw New Exception("invalid composition unit")
            If _heatCapacity.Type <> PhysicalUnitType.MassHeatCapacity And _heatCapacity.Type <> PhysicalUnitType.MolarHeatCapacity Then Throw New Exception("invalid heat capacity unit")
            If _enthalpy.Type <> PhysicalUnitType.MassSpecificEnergy And _enthalpy.Type <> PhysicalUnitType.MolarSpecificEnergy Then Throw New Exception("invalid enthalpy unit")

            Pressure = _pressure
            Temperature = _temperature
            Density = _density
            Composition = _composition
            HeatCapacity = _heatCapacity
            Enthalpy = _enthalpy
            Label = _label

            ' IDs are allocated only after validation succeeds, so they stay consecutive across
            ' failed constructions.
            Count += 1
            ID = Count
            IDLookup.Add(ID, Me)
        End Sub

        #End Region

        #Region "Clone, copy, equality operators"
        
        ''' <summary>
        ''' Builds a new set that refers to the same six unit instances. The clone passes through
        ''' the same validation, receives a fresh ID, is registered permanently, and has no label.
        ''' </summary>
        Public Function Clone() As PhysicalUnitSet
            Return New PhysicalUnitSet(Pressure, Temperature, Density, Composition, HeatCapacity, Enthalpy, Nothing)
        End Function

        ''' <summary>
        ''' Compares each slot by reference identity, since every unit is a single shared instance;
        ''' Label and ID are ignored, so a clone equals its source. Both operands are dereferenced,
        ''' so neither may be Nothing.
        ''' </summary>
        Public Shared Operator =(units1 As PhysicalUnitSet, units2 As PhysicalUnitSet) As Boolean
            Return units1.Pressure Is units2.Pressure And
                   units1.Temperature Is units2.Temperature And
                   units1.Density Is units2.Density And
                   units1.Composition Is units2.Composition And
                   units1.HeatCapacity Is units2.HeatCapacity And
                   units1.Enthalpy Is units2.Enthalpy
        End Operator

        ''' <summary>
        ''' Logical negation of the = operator by De Morgan's rule; any slot added to one operator
        ''' must be added to the other to keep them consistent.
        ''' </summary>
        Public Shared Operator <>(units1 As PhysicalUnitSet, units2 As PhysicalUnitSet) As Boolean
            Return units1.Pressure IsNot units2.Pressure Or
                   units1.Temperature IsNot units2.Temperature Or
                   units1.Density IsNot units2.Density Or
                   units1.Composition IsNot units2.Composition Or
                   units1.HeatCapacity IsNot units2.HeatCapacity Or
                   units1.Enthalpy IsNot units2.Enthalpy
        End Operator
        
        #End Region
        
        #Region "String representation"

        Public Overrides Function ToString() As String
            Return Label
        End Function
        
        #End Region

        #Region "Routines to manage the unit set"

        ''' <summary>
        ''' True only when unit is the very instance held in one of the six slots; a numerically
        ''' identical unit, such as GramsPerLitre while Density holds KilogramsPerCubicMetre, does
        ''' not count.
        ''' </summary>
        Public Function Contains(unit As PhysicalUnit) As Boolean
            Return Pressure Is unit Or
                   Temperature Is unit Or
                   Density Is unit Or
                   Composition Is unit Or
                   HeatCapacity Is unit Or
                   Enthalpy Is unit
        End Function

        ''' <summary>
        ''' Routes unit into the slot its type belongs to, switching that slot's basis when needed;
        ''' passing MolesPerLitre while Density holds KilogramsPerCubicMetre makes density molar. A
        ''' unit of any other type, such as Metres, leaves the set unchanged without error. On each
        ''' single-line If, the assignment and Return both run only when the test passes.
        ''' </summary>
        Public Sub ChangeTo(unit As PhysicalUnit)
            If unit.Type = PhysicalUnitType.Pressure Then Pressure = unit : Return
            If unit.Type = PhysicalUnitType.Temperature Then Temperature = unit : Return
            If unit.Type = PhysicalUnitType.MassDensity Or unit.Type = PhysicalUnitType.MolarDensity Then Density = unit : Return
            If unit.Type = PhysicalUnitType.MassComposition Or unit.Type = PhysicalUnitType.MolarComposition Then Composition = unit : Return
            If unit.Type = PhysicalUnitType.MassHeatCapacity Or unit.Type = PhysicalUnitType.MolarHeatCapacity Then HeatCapacity = unit : Return
            If unit.Type = PhysicalUnitType.MassSpecificEnergy Or unit.Type = PhysicalUnitType.MolarSpecificEnergy Then Enthalpy = unit : Return
        End Sub

        ''' <summary>
        ''' Pressure and Temperature match fixed types, but the other four slots match only the type
        ''' of the unit they currently hold. With Density set to KilogramsPerCubicMetre, asking for
        ''' MassDensity returns it while MolarDensity returns Nothing. Types outside the six slots
        ''' also give Nothing.
        ''' </summary>
        Public Function UnitForType(type As PhysicalUnitType) As PhysicalUnit
            If type = PhysicalUnitType.Pressure Then Return Pressure
            If type = PhysicalUnitType.Temperature Then Return Temperature
            If type = Density.Type Then Return Density
            If type = Composition.Type Then Return Composition
            If type = HeatCapacity.Type Then Return HeatCapacity
            If type = Enthalpy.Type Then Return Enthalpy
            Return Nothing
        End Function

        #End Region

    End Class

    ''' <summary>
    ''' Pairs a value with the unit it is expressed in. The fields are public and mutable, so
    ''' callers must keep Value and Unit consistent; UpdateUnit changes both together.
    ''' </summary>
    Public Class PhysicalQuantity

        Public Value As Double
        Public Unit As PhysicalUnit
        Public Label As String

        ''' <summary>
        ''' Returns the value expressed in UnitOut without changing this object; it throws when
        ''' UnitOut is of a different type.
        ''' </summary>
        Public Function ConvertTo(UnitOut As PhysicalUnit) As Double
            Return ConvertPhysicalUnit(Value, Unit, UnitOut)
        End Function

        Public Sub New(_value As Double, _unit As PhysicalUnit, Optional _label As String = Nothing)
            Value = _value
            Unit = _unit
            Label = _label
        End Sub

        ''' <summary>
        ''' Converts first and replaces the unit second, so a type mismatch throws before either
        ''' field changes. For example, 25 in DegreesCelsius updated to Kelvin becomes 298.15.
        ''' </summary>
        Public Sub UpdateUnit(newUnit As PhysicalUnit)
            Value = ConvertPhysicalUnit(Value, Unit, newUnit)
            Unit = newUnit
        End Sub

    End Class
    
    ' Standard unit sets
    Public ReadOnly SIFieldUnits As New PhysicalUnitSet(Megapascals, Kelvin,
                                                    KilomolesPerCubicMetre, MolesPerMole,
                                                    JoulesPerMolePerKelvin, JoulesPerMole, "SI (K, MPa, mol, J)")
    ''' <summary>
    ''' ReadOnly fixes only which set object the field refers to. ChangeTo or the property setters
    ''' on these shared presets change them for every user, whereas Clone gives an independent copy.
    ''' </summary>
    Public ReadOnly SIAcademicUnits As New PhysicalUnitSet(Bars, DegreesCelsius,
                                                    KilogramsPerCubicMetre, KilogramsPerKilogram,
                                                    KilojoulesPerKilogramPerKelvin, KilojoulesPerKilogram, "SI (°C, bar, kg, J)")
    ''' <summary>
    ''' Mixes a mass density, a molar composition, and mass-based heat capacity and enthalpy,
    ''' because each slot chooses its basis independently.
    ''' </summary>
    Public ReadOnly USFieldUnits As New PhysicalUnitSet(PoundsPerSquareInch, DegreesFahrenheit,
                                                        PoundsPerCubicFoot, PoundMolesPerPoundMole,
                                                        BritishThermalUnitsPerPoundPerDegreeFahrenheit, BritishThermalUnitsPerPound, "Field (°F, psia, lbmol, BTU)")
    
    ''' <summary>
    ''' Holds the same instances as the three preset fields, not copies, so a change made through
    ''' either route shows in both.
    ''' </summary>
    Public StandardUnitSets As PhysicalUnitSet() = New PhysicalUnitSet() {SIFieldUnits, SIAcademicUnits, USFieldUnits}

#End Region
    
    #Region "Unit sets for different quantity types"
    
    ''' <summary>
    ''' Shorter per-quantity choice lists. The density, composition, heat capacity and enthalpy
    ''' lists mix mass and molar units, matching the PhysicalUnitSet slots, and ChangeTo places any
    ''' element in the matching slot.
    ''' </summary>
    Public CustomPressureUnits As PhysicalUnit() = New PhysicalUnit() {
            Megapascals, Kilopascals,
            KilopascalsGauge, Bars, Atmospheres, PoundsPerSquareInchGauge, PoundsPerSquareInch
            }
    
    Public CustomTemperatureUnits As PhysicalUnit() = New PhysicalUnit() {
            Kelvin, DegreesCelsius, DegreesFahrenheit
            }
    
    Public CustomDensityUnits As PhysicalUnit() = New PhysicalUnit() {
            MolesPerLitre, KilomolesPerCubicMetre, KilogramsPerCubicMetre, PoundMolesPerCubicFoot, PoundsPerCubicFoot
            }
    
    Public CustomCompositionUnits As PhysicalUnit() = New PhysicalUnit() {
            MolesPerMole, PoundMolesPerPoundMole, KilogramsPerKilogram, PoundsPerPound
            }
    
    Public CustomHeatCapacityUnits As PhysicalUnit() = New PhysicalUnit() {
            JoulesPerMolePerKelvin, KilojoulesPerKilogramPerKelvin, 
            BritishThermalUnitsPerMolePerDegreeFahrenheit, BritishThermalUnitsPerPoundPerDegreeFahrenheit
            }
    
    Public CustomEnthalpyUnits As PhysicalUnit() = New PhysicalUnit() {
            JoulesPerMole, KilojoulesPerKilogram,
            BritishThermalUnitsPerMole, BritishThermalUnitsPerPound
            }
    
    #End Region

    #Region "Physical constants"
    
    ''' <summary>
    ''' Value is in J/K; use ConvertTo for other units. The field is not ReadOnly and the object is
    ''' mutable, so reassigning it or calling UpdateUnit on it changes it for every user.
    ''' </summary>
    Public BoltzmannConstant As New PhysicalQuantity(1.380649E-23, JoulesPerKelvin, Nothing)

    ''' <summary>
    ''' Value is in J mol⁻¹ K⁻¹, with the same shared mutability as BoltzmannConstant.
    ''' </summary>
    Public GasConstant As New PhysicalQuantity(8.31446261815324, JoulesPerMolePerKelvin, Nothing)
    
    #End Region
    
#Region "Conversion functions"

    #Region "Quantity conversion tables"
    
    ''' <summary>
    ''' Display name per quantity type. Dimensionless, MolarMass, EnergyDensity,
    ''' JouleThomsonCoefficient, Compressibility and CoefficientOfThermalExpansion have no entry, so
    ''' indexing with them throws KeyNotFoundException.
    ''' </summary>
    Public PhysicalUnitTypeNameLookup As New Dictionary(Of PhysicalUnitType, String) From {
        {PhysicalUnitType.Pressure, "Pressure"},
        {PhysicalUnitType.Temperature, "Temperature"},
        {PhysicalUnitType.Mass, "Mass"},
        {PhysicalUnitType.Moles, "Moles"},
        {PhysicalUnitType.Length, "Length"},
        {PhysicalUnitType.Time, "Time"},
        {PhysicalUnitType.Area, "Area"},
        {PhysicalUnitType.Volume, "Volume"},
        {PhysicalUnitType.MolarVolume, "Molar Volume"},
        {PhysicalUnitType.MassComposition, "Mass Composition"},
        {PhysicalUnitType.MolarComposition, "Molar Composition"},
        {PhysicalUnitType.MassDensity, "Mass Density"},
        {PhysicalUnitType.MolarDensity, "Molar Density"},
        {PhysicalUnitType.Velocity, "Velocity"},
        {PhysicalUnitType.MassFlowRate, "Mass Flow Rate"},
        {PhysicalUnitType.MolarFlowRate, "Molar Flow Rate"},
        {PhysicalUnitType.HeatTransferCoefficient, "Heat Transfer Coefficient"},
        {PhysicalUnitType.ThermalConductivity, "Thermal Conductivity"},
        {PhysicalUnitType.Viscosity, "Viscosity"},
        {PhysicalUnitType.Heat, "Heat"},
        {PhysicalUnitType.HeatFlowRate, "Heat Flow Rate"},
        {PhysicalUnitType.HeatCapacity, "Heat Capacity"},
        {PhysicalUnitType.MolarHeatCapacity, "Molar Heat Capacity"},
        {PhysicalUnitType.MassHeatCapacity, "Mass Heat Capacity"},
        {PhysicalUnitType.MolarSpecificEnergy, "Molar Specific Energy"},
        {PhysicalUnitType.MassSpecificEnergy, "Mass Specific Energy"}
        }
    
    ''' <summary>
    ''' Same keys as the name lookup. It maps to the array instances declared above, not copies, and
    ''' those arrays must already be initialised when this dictionary is built.
    ''' </summary>
    Public PhysicalUnitTypeUnitsLookup As New Dictionary(Of PhysicalUnitType, PhysicalUnit()) From {
        {PhysicalUnitType.Pressure, PressureUnits},
        {PhysicalUnitType.Temperature, TemperatureUnits},
        {PhysicalUnitType.Mass, MassUnits},
        {PhysicalUnitType.Moles, MolesUnits},
        {PhysicalUnitType.Length, LengthUnits},
        {PhysicalUnitType.Time, TimeUnits},
        {PhysicalUnitType.Area, AreaUnits},
        {PhysicalUnitType.Volume, VolumeUnits},
        {PhysicalUnitType.MolarVolume, MolarVolumeUnits},
        {PhysicalUnitType.MassComposition, MassCompositionUnits},
        {PhysicalUnitType.MolarComposition, MolarCompositionUnits},
        {PhysicalUnitType.MassDensity, MassDensityUnits},
        {PhysicalUnitType.MolarDensity, MolarDensityUnits},
        {PhysicalUnitType.Velocity, VelocityUnits},
        {PhysicalUnitType.MassFlowRate, MassFlowRateUnits},
        {PhysicalUnitType.MolarFlowRate, MolarFlowRateUnits},
        {PhysicalUnitType.HeatTransferCoefficient, HeatTransferCoefficientUnits},
        {PhysicalUnitType.ThermalConductivity, ThermalConductivityUnits},
        {PhysicalUnitType.Viscosity, ViscosityUnits},
        {PhysicalUnitType.Heat, HeatUnits},
        {PhysicalUnitType.HeatFlowRate, HeatFlowRateUnits},
        {PhysicalUnitType.HeatCapacity, HeatCapacityUnits},
        {PhysicalUnitType.MolarHeatCapacity, MolarHeatCapacityUnits},
        {PhysicalUnitType.MassHeatCapacity, MassHeatCapacityUnits},
        {PhysicalUnitType.MolarSpecificEnergy, MolarSpecificEnergyUnits},
        {PhysicalUnitType.MassSpecificEnergy, MassSpecificEnergyUnits}
        }

    #End Region
    
    ''' <summary>
    ''' Converts per-component fractions between mass and molar basis using per-component molar
    ''' masses in the same order. Mole to mass multiplies each fraction by its molar mass and mass
    ''' to mole divides, and the result passes through Normalise. For example, mole fractions {0.5,
    ''' 0.5} with MW {16, 44} give {8, 22} before Normalise. The input array is never modified.
    ''' </summary>
    Public Function ConvertComposition(zIn() As Double, MW() As Double,
                                       CompositionTypeIn As PhysicalUnitType, CompositionTypeOut As PhysicalUnitType) As Double()
        ' Lengths must match; two empty arrays pass this check.
        If (zIn.Length <> MW.Length) Then Throw New Exception("ConvertComposition: input arrays have unequal length")
        If (CompositionTypeIn <> PhysicalUnitType.MassComposition And CompositionTypeIn <> PhysicalUnitType.MolarComposition) Or
           (CompositionTypeOut <> PhysicalUnitType.MassComposition And CompositionTypeOut <> PhysicalUnitType.MolarComposition) Then Throw New Exception("ConvertComposition: invalid density unit types")

        ' Visual Basic array bounds are upper indices, so an n of Length - 1 gives zTemp exactly
        ' Length elements; an empty input gives -1, an empty array, and loops that never run.
        Dim n As Integer = zIn.Length - 1
        Dim zTemp(n) As Double
        ' Copies the input so that the scaling below works on a private array and the caller's zIn
        ' is left untouched.
        For i = 0 To n
            zTemp(i) = zIn(i)
        Next

        ' When both bases match, the copy is returned without Normalise, so it keeps whatever
        ' total the input had.
        If CompositionTypeIn = CompositionTypeOut Then
            Return zTemp
        End If

        If CompositionTypeIn = PhysicalUnitType.MolarComposition Then
            For i = 0 To n
                zTemp(i) *= MW(i)
            Next
        Else
            ' Division by a zero molar mass gives Infinity or NaN for that component under
            ' floating-point rules.
            For i = 0 To n
                zTemp(i) /= MW(i)
            Next
        End If

        zTemp = Normalise(zTemp)
        Return zTemp

    End Function
    
    ''' <summary>
    ''' Converts a mixture density between any two density units. Across mass and molar bases, it
    ''' uses the mixture molar mass formed from z and MWi in grams per mole. For example, 1.2 kg/m³
    ''' with MW 28.97 becomes 1200 g/m³ / 28.97 = 41.42 mol/m³, then 0.04142 kmol/m³.
    ''' </summary>
    Public Function ConvertDensity(DensityIn As Double, z() As Double, MWi() As Double,
                                   UnitIn As PhysicalUnit, UnitOut As PhysicalUnit) As Double
        
        If z.Length <> MWi.Length Then Throw New Exception("ConvertDensity: input arrays have unequal length")
        If UnitIn.Type <> PhysicalUnitType.MassDensity And UnitIn.Type <> PhysicalUnitType.MolarDensity Then Throw New Exception("ConvertDensity: input unit is not a valid density unit")
        If UnitOut.Type <> PhysicalUnitType.MassDensity And UnitOut.Type <> PhysicalUnitType.MolarDensity Then Throw New Exception("ConvertDensity: output unit is not a valid density unit")

        ' Same basis needs only scaling, so z and MWi play no part here beyond the length check
        ' above.
        If UnitIn.Type = UnitOut.Type Then Return ConvertPhysicalUnit(DensityIn, UnitIn, UnitOut)
        
        ' Calculate mixture molar mass
        Dim MW As Double = 0
        ' The weighted sum gives the mixture molar mass when z holds mole fractions. Empty arrays
        ' leave MW at zero, which makes the mass-to-molar branch divide by zero and the
        ' molar-to-mass branch return zero.
        For i = 0 To z.Length - 1
            MW += MWi(i) * z(i)
        Next
        
        Dim dOut As Double
        If UnitIn.Type = PhysicalUnitType.MassDensity Then
            ' Grams per cubic metre divided by grams per mole gives moles per cubic metre, so both
            ' intermediates are chosen to match the units of MW.
            dOut = ConvertPhysicalUnit(DensityIn, UnitIn, GramsPerCubicMetre)
            dOut /= MW
            dOut = ConvertPhysicalUnit(dOut, MolesPerCubicMetre, UnitOut)
        Else
            dOut = ConvertPhysicalUnit(DensityIn, UnitIn, MolesPerCubicMetre)
            dOut *= MW
            dOut = ConvertPhysicalUnit(dOut, GramsPerCubicMetre, UnitOut)
        End If

        Return dOut

    End Function

    ''' <summary>
    ''' Core conversion: lifts Input to the standard unit of the type, then maps it into UnitOut.
    ''' For example, 1 bar gives 1 / 1E-5 = 100000 Pa, then 100000 * 0.000145037 = 14.5038 psia.
    ''' Units of different types, even mass and molar densities, are rejected with an exception.
    ''' </summary>
    Public Function ConvertPhysicalUnit(Input As Double, UnitIn As PhysicalUnit, UnitOut As PhysicalUnit) As Double
        If UnitIn.Type <> UnitOut.Type Then Throw New Exception("ConvertUnit: cannot convert between different unit types")
        Return UnitOut.FromStandard(UnitIn.ToStandard(Input))
    End Function

#End Region
    
End Module
