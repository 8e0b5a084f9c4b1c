Partial Public Module SolidCalculations

    ''' <summary>
    ''' Each instance registers itself on construction in two shared dictionaries, one keyed by an
    ''' auto-assigned ID and one by name, so FromID and FromName can return the same object later.
    ''' </summary>
    Public Class SolidDensityModel

        ''' <summary>
        ''' Shared by all instances and incremented before each ID is taken, so the first model gets
        ''' ID 1 and IDs follow creation order.
        ''' </summary>
        Public Shared Count As Integer = 0
        Private Shared ReadOnly IDLookup As Dictionary(Of Integer, SolidDensityModel) = New Dictionary(Of Integer, SolidDensityModel)
        Private Shared ReadOnly NameLookup As Dictionary(Of String, SolidDensityModel) = New Dictionary(Of String, SolidDensityModel)

        ''' <summary>
        ''' Returns Nothing for any ID never assigned, including 0 and negative values.
        ''' </summary>
        Public Shared Function FromID(ID As Integer) As SolidDensityModel
            If IDLookup.ContainsKey(ID) Then
                Return IDLookup(ID)
            Else
                Return Nothing
            End If
        End Function
        Public Shared Function FromName(_name As String) As SolidDensityModel
            If NameLookup.ContainsKey(_name) Then
                Return NameLookup(_name)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Compares IDs only; both operands must be non-Nothing because the ID of each is read.
        ''' </summary>
        Public Shared Operator =(model1 As SolidDensityModel, model2 As SolidDensityModel) As Boolean
            Return model1.ID = model2.ID
        End Operator
        Public Shared Operator <>(model1 As SolidDensityModel, model2 As SolidDensityModel) As Boolean
            Return model1.ID <> model2.ID
        End Operator
        Public Overrides Function ToString() As String
            Return Name
        End Function

        Public Property ID As Integer
        Public Property Name As String

        Public Sub New(
                       _name As String
                       )
            Name = _name

            Count += 1
            Me.ID = Count
            ' Names must be unique: a repeated name makes NameLookup.Add throw ArgumentException,
            ' after Count, ID and the ID entry have already been set.
            IDLookup.Add(Me.ID, Me)
            NameLookup.Add(Name, Me)
        End Sub
    End Class

End Module
