' Encodes a view-state key as five dot-separated pieces in the fixed order user, target, folder,
' view, custom, with '*' standing for an absent piece. Constructors either collect typed values
' and assemble the key, or accept an existing identifier. JSON text starting with '{' is
' deserialized and assembled, while other text is split back into its pieces. Both paths turn a
' non-numeric view piece into a numeric id by loading the named view, which GetView and
' GetViewState then use.
Imports Sydatra.Data.Entities
Imports Sydatra.Security
Imports LorroZa.Core
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports System.Web.Script.Serialization

Namespace Views
    Public Class ViewStateId
        Implements IViewStateIdProvider

        Public Const USER_ID As String = "uid"
        Public Const VIEW_ID As String = "viewId"
        Public Const TARGET_ID As String = "tid"
        Public Const FOLDER_ID As String = "eid"
        Public Const CUSTOM_ID As String = "custom"
        Private Const EDITOR As String = "editor"

        Sub New(ByVal identifier As String)
            ConstructId(identifier)
        End Sub

        ''' <summary>
        ''' The current user id is recorded first. A missing view id leaves '*' in the view
        ''' position: view 12 for user 7 gives '7.*.*.12.*'.
        ''' </summary>
        Sub New(ByVal viewId As Integer?)
            Values.Add(USER_ID, LorroZa.Core.Security.User.GetCurrentUser.Id)

            If viewId.HasValue Then Values.Add(VIEW_ID, viewId)
            AssembleId()
        End Sub

        Sub New(ByVal viewId As Integer?, ByVal isEditor As Boolean)
            Values.Add(USER_ID, LorroZa.Core.Security.User.GetCurrentUser.Id)

            If viewId.HasValue Then Values.Add(VIEW_ID, viewId)
            ' The custom piece 'editor' makes the key end in '.editor', which is what IsEditor
            ' tests for.
            If isEditor Then Values.Add(CUSTOM_ID, EDITOR)
            AssembleId()
        End Sub

        Sub New(ByVal viewId As Integer?, ByVal entityId As Integer?, ByVal folderId As Integer?)
            Values.Add(USER_ID, LorroZa.Core.Security.User.GetCurrentUser.Id)

            If entityId.HasValue Then Values.Add(TARGET_ID, entityId)
            If folderId.HasValue Then Values.Add(FOLDER_ID, folderId)
            If viewId.HasValue Then Values.Add(VIEW_ID, viewId)
            AssembleId()
        End Sub

        ReadOnly Property IsEditor() As Boolean Implements IViewStateIdProvider.IsEditor
            Get
                Return ID.EndsWith(".editor")
            End Get
        End Property

        Protected Property ID As String

        Private Property Values As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

        Private Function AddPiece(ByVal key As String) As String
            Dim result As String = String.Empty

            If Values.ContainsKey(key) Then
                result = Values(key).ToString
            Else
                result = "*"
            End If

            Return result
        End Function

        Private Sub ConvertViewNameToViewId()
            Dim viewName As String = String.Empty

            If Values.Keys.Contains(VIEW_ID) Then
                viewName = Values(VIEW_ID).ToString
                Dim vId As Integer = 0

                ' If viewId is not an integer or the "*" placeholder, then this is a 'named' view. Convert.
                If viewName = "*" Then
                    Values.Remove(VIEW_ID)
                ElseIf Integer.TryParse(viewName, vId) = False Then
                    ' The lookup replaces the name with the view's integer id, so GetView can load
                    ' the view by id.
                    Values(VIEW_ID) = ElementWithCustomId(Of Queries.View, Integer).Load(viewName).Id
                End If
            End If
        End Sub

        Public Overridable Function GetView() As Queries.View
            If Values.Keys.Contains(VIEW_ID) Then
                Return PersistableBase(Of Queries.View, Integer).Load(Values(VIEW_ID))
            Else
                Return Nothing
            End If
        End Function

        Public Overridable Function GetViewState() As Queries.ViewState
            Dim view As Queries.View = GetView()

            If view IsNot Nothing Then
                Return view.GetState(Me)
            End If

            Return Nothing
        End Function

        Protected Overridable Sub ConstructId(ByVal identifier As String)
            If Not String.IsNullOrEmpty(identifier) Then
                ' A leading '{' marks a JSON dictionary of the named keys, and anything else is
                ' taken as a dotted key. Empty or null input leaves Values empty and ID unset.
                If identifier.StartsWith("{") Then
                    AssembleId(identifier)
                Else
                    DisassembleId(identifier)
                End If
            End If
        End Sub

        Protected Overridable Sub AssembleId(Optional ByVal identifier As String = Nothing)
            If Not identifier Is Nothing Then
                Values = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(identifier)
            End If

            ConvertViewNameToViewId()

            ' Fills in the current user when the JSON omitted uid, so the first piece is a user id
            ' rather than '*'.
            If Not Values.Keys.Contains(USER_ID) Then Values(USER_ID) = LorroZa.Core.Security.User.GetCurrentUser.Id.ToString

            Dim resultId As New Text.StringBuilder
            resultId.AppendFormat("{0}.", AddPiece(USER_ID))
            resultId.AppendFormat("{0}.", AddPiece(TARGET_ID))
            resultId.AppendFormat("{0}.", AddPiece(FOLDER_ID))
            resultId.AppendFormat("{0}.", AddPiece(VIEW_ID))
            resultId.AppendFormat("{0}", AddPiece(CUSTOM_ID))
            ID = resultId.ToString
            resultId = Nothing
        End Sub

        Protected Overridable Sub DisassembleId(ByVal identifier As String)
            ' A key with other than five pieces is not unpacked and Values stays as it was. For
            ' example, 'a.b' keeps the empty dictionary, so GetView returns Nothing.
            Dim pieces As String() = identifier.Split(Convert.ToChar("."))

            If pieces.Length = 5 Then
                Values.Clear()
                Values.Add(USER_ID, pieces(0))
                Values.Add(TARGET_ID, pieces(1))
                Values.Add(FOLDER_ID, pieces(2))
                Values.Add(VIEW_ID, pieces(3))
                Values.Add(CUSTOM_ID, pieces(4))
            End If

            ConvertViewNameToViewId()
            ' The incoming text is kept as the key unchanged, even when a view name in it was
            ' resolved to an id in Values.
            ID = identifier
        End Sub

        Public Overridable Function GetId() As String Implements Queries.IViewStateIdProvider.GetId
            Return ID
        End Function

    End Class
End Namespace
