Imports Sydatra
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Actions
    ''' <summary>Executes a block of commands with changed [L0] tag values.</summary>
    ''' <remarks>
    ''' The target is loaded from the first sub-term, the 'depth' attribute, or the 'url' attribute of the using block.
    ''' </remarks>
    Friend NotInheritable Class UsingBlock
        Inherits ActionBase

#Region " Public Methods "

#Region " Term "

        ''' <summary>Defines a <see cref="Action"/> factory for the <see cref="UsingBlock"/>.</summary>
        Friend NotInheritable Class Factory
            Inherits ActionFactory
            ''' <summary>Creates a new instance of the term.</summary>
            Friend Sub New()
                MyBase.New("using", 0, 1, 1, Integer.MaxValue)
            End Sub
            ''' <summary>Creates a new <see cref="UsingBlock"/> for the matching node.</summary>
            ''' <param name="node">The matching node, the term will be initialized to this node.</param>
            ''' <returns>The new <see cref="UsingBlock"/></returns>
            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New UsingBlock(node)
            End Function
        End Class

#End Region

        Private ReadOnly Target As Term
        Private ReadOnly Depth As Integer?
        Private ReadOnly CustomID As String
        Private ReadOnly URL As String

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            ' The target is chosen in this order: first sub-term, then the 'url' attribute, then
            ' the 'depth' attribute.
            If node.SubTerms.Count > 0 Then
                Me.Target = node.SubTerms.Item(0)
            Else
                If node.Contains("url") Then
                    Me.URL = node.GetString("url")
                Else
                    Dim dept As Integer = 0
                    ' A 'depth' value that parses as an integer is used as a depth. Any other text
                    ' is kept as a custom ID. For example, "2" gives depth 2, while "owner" is
                    ' looked up as a custom ID.
                    Me.CustomID = node.GetString("depth")
                    If Integer.TryParse(Me.CustomID, dept) Then Me.Depth = dept
                End If
            End If
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Control
            Dim etx As EntityContext = CType(ctx, EntityContext)
            Dim rowID As Integer? = Nothing
            Dim entity As EntityBase = Nothing
            If Me.Target IsNot Nothing Then
                ' The sub-term must evaluate to an entity ID.
                rowID = Me.Target.GetInteger(etx)
            ElseIf Me.Depth.HasValue Then
                entity = etx.GetEntity(etx.DAL.EntId, Me.Depth.Value)
            ElseIf Not String.IsNullOrWhiteSpace(Me.CustomID) Then
                entity = etx.GetEntity(etx.DAL.EntId, Me.CustomID)
            Else
                ' Tags in the URL are replaced at run time. A blank result runs nothing, and a
                ' result that is not an integer throws.
                Dim tagValue As String = etx.ReplaceTag(Me.Node, Me.URL)
                If Not String.IsNullOrWhiteSpace(tagValue) Then
                    Dim tgtid As Integer = 0
                    If Not Integer.TryParse(tagValue, tgtid) Then Throw New Sydatra.Rules.RuleException(Me.Node, "URL does not resolve to an integer: [{0}]", tagValue)
                    rowID = tgtid
                End If
            End If
            If entity Is Nothing Then
                If rowID.HasValue Then entity = etx.GetEntity(rowID.Value)
                ' A target that cannot be resolved skips the block and returns Ok.
                If entity Is Nothing Then Return Control.Ok
            End If
            ' The block runs against the resolved entity with row 0.
            Return etx.ExecuteUsing(Me.Node, entity.Id, 0)
        End Function

#End Region

    End Class

End Namespace
