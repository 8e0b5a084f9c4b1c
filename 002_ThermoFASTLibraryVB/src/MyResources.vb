''' <summary>
''' The data tables of the library (My.Resources). Each table is a tab-separated text file in the
''' Resources folder, embedded in the assembly under the name ThermoFAST_Library_VB.Resources.(name).txt
''' and returned whole as a String, in the layout that UtilityFunctions.ArrayReadIn reads: header
''' rows first, then one row per component in the order of Components_Name, numbers written with a
''' "." decimal point. Units: K, Pa, g/mol, m³/mol, J/mol.
''' </summary>
Namespace My.Resources

    Public Module Resources

        ''' <summary>Reads one embedded table as text.</summary>
        Private Function ReadTable(Name As String) As String
            Using Stream As IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream("ThermoFAST_Library_VB.Resources." & Name & ".txt")
                Using Reader As New IO.StreamReader(Stream, Text.Encoding.UTF8)
                    Return Reader.ReadToEnd()
                End Using
            End Using
        End Function

        ''' <summary>Component names and formulas (2 header rows, one row per component).</summary>
        Public ReadOnly Property Components_Name As String
            Get
                Return ReadTable("Components_Name")
            End Get
        End Property
        ''' <summary>TREND fluid name of each component.</summary>
        Public ReadOnly Property Components_Trend As String
            Get
                Return ReadTable("Components_Trend")
            End Get
        End Property
        ''' <summary>Tc (K), Pc (Pa), acentric factor, MW (g/mol), vc (m³/mol).</summary>
        Public ReadOnly Property Components_CriticalProperties As String
            Get
                Return ReadTable("Components_CriticalProperties")
            End Get
        End Property
        ''' <summary>The alternative critical-property set, same columns as Components_CriticalProperties.</summary>
        Public ReadOnly Property Components_HYSYS_CriticalProperties As String
            Get
                Return ReadTable("Components_HYSYS_CriticalProperties")
            End Get
        End Property
        ''' <summary>Normal boiling point (K) and number of carbon atoms.</summary>
        Public ReadOnly Property Components_OtherProperties As String
            Get
                Return ReadTable("Components_OtherProperties")
            End Get
        End Property
        ''' <summary>Melting (fusion) properties and triple point of each component.</summary>
        Public ReadOnly Property Components_SolidProperties As String
            Get
                Return ReadTable("Components_SolidProperties")
            End Get
        End Property
        ''' <summary>Solid-solid transition properties (Tm = 0: no transition).</summary>
        Public ReadOnly Property Components_SolidSolidTransitionProperties As String
            Get
                Return ReadTable("Components_SolidSolidTransitionProperties")
            End Get
        End Property
        ''' <summary>Solid density polynomial c0..c4 in T (kg/m³), 1 header row.</summary>
        Public ReadOnly Property Components_SolidDensity_DIPPR100 As String
            Get
                Return ReadTable("Components_SolidDensity_DIPPR100")
            End Get
        End Property
        ''' <summary>Vapour pressure coefficients ln(p/Pa) = A + B/T + C ln T + D T^E and the upper temperature limit (K), 1 header row.</summary>
        Public ReadOnly Property Components_AntoineCoefficients As String
            Get
                Return ReadTable("Components_AntoineCoefficients")
            End Get
        End Property
        ''' <summary>Peng-Robinson-Stryjek-Vera kappa1 of each component.</summary>
        Public ReadOnly Property Components_EquationOfStateParameters As String
            Get
                Return ReadTable("Components_EquationOfStateParameters")
            End Get
        End Property
        ''' <summary>Ideal-gas heat capacity (Cp/R polynomial) and formation properties (J/mol).</summary>
        Public ReadOnly Property Components_IdealProperties As String
            Get
                Return ReadTable("Components_IdealProperties")
            End Get
        End Property
        ''' <summary>Hydrate guest size and Kihara potential parameters.</summary>
        Public ReadOnly Property Components_HydrateProperties As String
            Get
                Return ReadTable("Components_HydrateProperties")
            End Get
        End Property
        ''' <summary>Hydrate equilibrium correlation coefficients, in the row order of Components_HydrateProperties.</summary>
        Public ReadOnly Property Components_HydrateEquilibriumParameters As String
            Get
                Return ReadTable("Components_HydrateEquilibriumParameters")
            End Get
        End Property
        ''' <summary>Vapour-liquid binary interaction parameters k(ij), 3 header rows.</summary>
        Public ReadOnly Property ThermoFAST_BIPs_VLE As String
            Get
                Return ReadTable("ThermoFAST_BIPs_VLE")
            End Get
        End Property
        ''' <summary>Solid-fluid binary interaction parameters k(ij), 3 header rows.</summary>
        Public ReadOnly Property ThermoFAST_BIPs_SLE As String
            Get
                Return ReadTable("ThermoFAST_BIPs_SLE")
            End Get
        End Property
        ''' <summary>Exponents C(ij) of the composition-dependent mixing rule, 1 header row.</summary>
        Public ReadOnly Property BIP_CD_Cij As String
            Get
                Return ReadTable("BIP_CD_Cij")
            End Get
        End Property
        ''' <summary>Model names offered for each property.</summary>
        Public ReadOnly Property UserInterface_Models As String
            Get
                Return ReadTable("UserInterface_Models")
            End Get
        End Property
        ''' <summary>Names of the BIP data sets.</summary>
        Public ReadOnly Property UserInterface_BIPDataSets As String
            Get
                Return ReadTable("UserInterface_BIPDataSets")
            End Get
        End Property
        ''' <summary>Constants of the hydrate structures sI, sII and sH.</summary>
        Public ReadOnly Property Models_HydrateGeneralStructures As String
            Get
                Return ReadTable("Models_HydrateGeneralStructures")
            End Get
        End Property
        ''' <summary>The seven hydrate cavities (sI small, large; sII small, large; sH small, medium, large).</summary>
        Public ReadOnly Property Models_HydrateSpecificStructures As String
            Get
                Return ReadTable("Models_HydrateSpecificStructures")
            End Get
        End Property
        ''' <summary>Shell radii and water counts of each hydrate cavity.</summary>
        Public ReadOnly Property Models_HydrateIndividualShells As String
            Get
                Return ReadTable("Models_HydrateIndividualShells")
            End Get
        End Property

    End Module

End Namespace
