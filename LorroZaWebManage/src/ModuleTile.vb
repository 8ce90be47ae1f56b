''' <summary>
''' A tile of the Manage overview: icon, label and description, its scripts, and the
''' notifications it raises while checking its load conditions.
''' </summary>
Public MustInherit Class ModuleTile
    Inherits ModuleItem

    Public Property Icon As String
    Public Property Description As String
    Public Property Visible As Boolean = True
    Public ReadOnly Property Notifications As New List(Of String)

    ''' <summary>Whether the tile is shown at all; tiles that need a licence or a setting override it.</summary>
    Public Overridable Function MeetsLoadConditions() As Boolean
        Return True
    End Function

    ''' <summary>Refreshes the tile's state (Visible, notifications) before it is shown.</summary>
    Public Overridable Sub UpdateState()
    End Sub

    Protected Sub AddNotification(message As String, ParamArray args As Object())
        Notifications.Add(If(args Is Nothing OrElse args.Length = 0, message, String.Format(message, args)))
    End Sub

End Class
