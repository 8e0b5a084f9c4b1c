Partial Public Module SolidCalculations

    ''' <summary>
    ''' Each instance registers itself in shared ID and name dictionaries when constructed, and
    ''' pairs its name with a SolidEquilibriumDLLModel value; FromID and FromName return Nothing
    ''' when the key is absent.
    ''' </summary>
    Public Class SolidEquilibriumModel

        ''' <summary>
        ''' Shared by all instances and incremented before each ID is assigned, so IDs start at 1
        ''' and follow creation order.
        ''' </summary>
        Public Shared Count As Integer = 0
        Private Shared ReadOnly IDLookup As Dictionary(Of Integer, SolidEquilibriumModel) = New Dictionary(Of Integer, SolidEquilibriumModel)
        Private Shared ReadOnly NameLookup As Dictionary(Of String, SolidEquilibriumModel) = New Dictionary(Of String, SolidEquilibriumModel)

        Public Shared Function FromID(ID As Integer) As SolidEquilibriumModel
            If IDLookup.ContainsKey(ID) Then
                Return IDLookup(ID)
            Else
                Return Nothing
            End If
        End Function
        Public Shared Function FromName(_name As String) As SolidEquilibriumModel
            If NameLookup.ContainsKey(_name) Then
                Return NameLookup(_name)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Equality is by ID only, so the DLLModel value plays no part; both operands must be
        ''' non-Nothing because the ID of each is read.
        ''' </summary>
        Public Shared Operator =(model1 As SolidEquilibriumModel, model2 As SolidEquilibriumModel) As Boolean
            Return model1.ID = model2.ID
        End Operator
        Public Shared Operator <>(model1 As SolidEquilibriumModel, model2 As SolidEquilibriumModel) As Boolean
            Return model1.ID <> model2.ID
        End Operator
        Public Overrides Function ToString() As String
            Return Name
        End Function

        Public Property ID As Integer
        Public Property Name As String
        ''' <summary>
        ''' Holds SolidEquilibriumDLLModel.None when the constructor receives no second argument.
        ''' </summary>
        Public Property DLLModel As SolidEquilibriumDLLModel

        Public Sub New(
                       _name As String,
                       Optional _dllModel As SolidEquilibriumDLLModel = SolidEquilibriumDLLModel.None
                       )
            Name = _name
            DLLModel = _dllModel

            Count += 1
            Me.ID = Count
            IDLookup.Add(Me.ID, Me)
            ' A repeated name makes NameLookup.Add throw ArgumentException, after Count has
            ' advanced and the ID entry was stored.
            NameLookup.Add(Name, Me)
        End Sub
    End Class

    ''' <summary>
    ''' None is the constructor default for DLLModel; Classical and Trusler carry explicit values 1
    ''' and 2.
    ''' </summary>
    Public Enum SolidEquilibriumDLLModel
        None = -1
        Classical = 1
        Trusler = 2
    End Enum

End Module
