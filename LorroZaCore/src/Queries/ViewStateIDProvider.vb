' Builds and parses a dot-separated view state key from four optional integer ids and an editor
' flag. GetId writes the user, entity, folder and view ids in that order, using an asterisk for a
' missing id, and ends with either the word editor or an asterisk. The string constructor reverses
' this through Parse.
Namespace Queries

    Public NotInheritable Class ViewStateIDProvider
        Implements IViewStateIdProvider

#Region " Lifecycle "

        Public Sub New()
        End Sub

        Public Sub New(ByVal id As String)
            Parse(id)
        End Sub

#End Region

#Region " Public Methods "

        Public Function GetId() As String Implements IViewStateIdProvider.GetId
            Dim buf As New System.Text.StringBuilder()
            Append(buf, Me.UserID)
            Append(buf, Me.EntityID)
            Append(buf, Me.FolderID)
            Append(buf, Me.ViewID)
            ' Example: UserID 5, EntityID Nothing, FolderID 12, ViewID 3 and IsEditor False give
            ' 5.*.12.3.*.
            buf.Append(If(Me.IsEditor, EDITOR, ISNULL))
            Return buf.ToString()
        End Function

#End Region

#Region " Private Members "

        Private Const EDITOR As String = "editor"

        Private Const ISNULL As String = "*"

        Private Shared Sub Append(buf As System.Text.StringBuilder, val As System.Nullable(Of Integer))
            If val.HasValue Then
                buf.Append(val.Value)
            Else
                buf.Append(ISNULL)
            End If
            buf.Append(".")
        End Sub


        Private Sub Parse(ByVal id As String)
            ' id must not be Nothing. Missing, asterisk and non-numeric parts all parse as
            ' Nothing, so 5.x.12 gives UserID 5, FolderID 12, and Nothing for EntityID and ViewID.
            Dim parts As String() = id.Split(New Char() {"."c})
            Me.UserID = ParseID(parts, 0)
            Me.EntityID = ParseID(parts, 1)
            Me.FolderID = ParseID(parts, 2)
            Me.ViewID = ParseID(parts, 3)
            ' A fifth part other than editor, or no fifth part, leaves IsEditor at its default of
            ' False.
            If parts.Length > 4 Then
                Me.IsEditor = (parts(4) = EDITOR)
            End If
        End Sub

        Private Shared Function ParseID(ByVal parts As String(), ByVal index As Integer) As System.Nullable(Of Integer)
            If index >= parts.Length Then Return Nothing
            Dim part As String = parts(index)
            If part = ISNULL Then Return Nothing
            Dim id As Integer = 0
            If Integer.TryParse(part, id) Then Return id
            Return Nothing
        End Function

#Region " Properties "

        Public Property UserID() As System.Nullable(Of Integer)

        Public Property EntityID() As System.Nullable(Of Integer)

        Public Property FolderID() As System.Nullable(Of Integer)

        Public Property ViewID() As System.Nullable(Of Integer)

        Public Property IsEditor() As Boolean Implements IViewStateIdProvider.IsEditor

#End Region

#End Region

    End Class

End Namespace
