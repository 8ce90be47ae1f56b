''' <summary>
''' Holds a pair of integer allow and deny values and turns them into a dictionary keyed allow and
''' deny; the parameterless constructor leaves both at zero.
''' </summary>
Public Class Privilege

    Public Sub New()
        ' parameterless
    End Sub
    Public Sub New(allow As Integer, deny As Integer)
        Me.allow = allow : Me.deny = deny
    End Sub

#Region "properties"

    Public Property allow As Integer
    Public Property deny As Integer

#End Region

#Region "to dictionary"

    Public Overridable Function ToDictionary() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"allow", Me.allow},
            {"deny", Me.deny}
        }
    End Function

#End Region

End Class
