' Resolves a view's custom id to its numeric id and builds view-state ids from it. Found ids are
' remembered in one shared dictionary, and one lock guards every read and write. The
' GetViewStateID overloads chain the steps: custom id to view id, then to a user (the current one
' by default), then to a ViewStateIDProvider that produces the string.
Namespace Queries
''' <summary>
''' Provides caching of views as a performance optimization.
''' </summary>
Public NotInheritable Class ViewCache

#Region "Private Fields"

    Private Shared ReadOnly Lock As New Object
    ''' <summary>
    ''' Keys are compared case-insensitively, so "Orders" and "ORDERS" hit the same entry.
    ''' </summary>
    Private Shared ReadOnly ViewIDs As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

#End Region

#Region "Constructors"

    ''' <remarks>Hide the default constructor to prevent instantiation.</remarks>
    Private Sub New()
        ' NOP
    End Sub

#End Region

#Region "ViewID Methods"

    Public Shared Function GetViewID(ByVal customID As String) As Integer?

        SyncLock ViewCache.Lock
            Dim id As Integer
            If Not ViewCache.ViewIDs.TryGetValue(customID, id) Then
                Dim found As View = Sydatra.Data.Entities.ElementWithCustomId(Of View, Integer).Load(customID)
                ' A custom id with no view is not cached, so every later call for it queries
                ' again.
                If (found Is Nothing) Then Return Nothing
                id = found.Id
                ' The entry is stored under the loaded view's own CustomId; the case-insensitive
                ' comparer makes it match the argument.
                ViewCache.ViewIDs(found.CustomId) = id
            End If
            Return id
        End SyncLock

    End Function

    Public Shared Function GetViewStateID(ByVal customID As String, Optional ByVal user As Security.User = Nothing) As String

        Dim id As Integer? = ViewCache.GetViewID(customID)
        If Not id.HasValue Then Return Nothing
        Return ViewCache.GetViewStateID(id.Value, user)

    End Function

    Public Shared Function GetViewStateID(ByVal viewID As Integer, Optional ByVal user As Security.User = Nothing) As String

        If user Is Nothing Then user = Security.User.GetCurrentUser()
        ' This path always asks for a non-editor state id.
        Return ViewCache.GetViewStateID(viewID, user.Id, False)

    End Function

    Public Shared Function GetViewStateID(ByVal viewID As Integer, ByVal userID As Integer, Optional ByVal isEditor As Boolean = False) As String
        Dim provider As New ViewStateIDProvider() With {
            .UserID = userID,
            .ViewID = viewID,
            .IsEditor = isEditor
        }
        Return provider.GetId()
    End Function

#End Region

End Class
End Namespace
