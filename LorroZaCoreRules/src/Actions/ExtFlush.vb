' Saves pending extension values for the current entity context, with the scope chosen from an
' optional id. A blank id flushes everything. A plain id flushes that extension. An id containing
' a colon is loaded as a column id, and that column's owning extension is flushed. GetID takes the
' id from the node at parse time or from the "id" term on each run.
Imports Sydatra
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Actions
    ''' <summary>Saves all modified values in all dirty data extensions.</summary>
    Friend NotInheritable Class ExtFlush
        Inherits ActionBase

#Region " Terms "

        Friend NotInheritable Class Factory
            Inherits ActionFactory
            Friend Sub New()
                MyBase.New("ext-flush", 0, 1, 0, 0)
                RegisterStringTerm("id")
            End Sub
            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New ExtFlush(node)
            End Function
        End Class

#End Region

#Region " Public Methods "

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.IDTerm = node.GetTerm("id", False)
            If Me.IDTerm Is Nothing Then Me.ID = node.GetID(Nothing)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Control
            Dim etx As EntityContext = CType(ctx, EntityContext)
            Dim extId As String = Me.GetID(ctx)
            ' Example: a blank id calls Flush with an empty Integer?, "abc" flushes extension abc,
            ' and "abc:def" loads that column and flushes col.Extension.
            If String.IsNullOrWhiteSpace(extId) Then
                etx.DAL.Flush(New Integer?())
            ElseIf extId.IndexOf(":"c) < 0 Then
                Dim ext As Extension = etx.LoadExtension(Me.Node, extId, True)
                etx.DAL.Flush(ext, False)
            Else
                Dim col As ExtensionColumn = etx.LoadExtensionColumn(Me.Node, extId, Nothing)
                etx.DAL.Flush(col.Extension, False)
            End If
            Return Control.Ok
        End Function

        Protected Function GetID(ByVal ctx As Sydatra.Rules.Context) As String
            ' A term takes precedence and is re-evaluated on every execution; otherwise the id
            ' read from the node at parse time is returned.
            If Me.IDTerm Is Nothing Then Return Me.ID
            Return Me.IDTerm.GetString(ctx)
        End Function

#End Region

    End Class

End Namespace
