' Exposes a file's document type to rules as a string term keyed by the type's custom id. Reading
' returns the custom id of the type on the file that the EntityContext resolves for this node, and
' assigning loads a document type by custom id and sets it on that file.
Imports Sydatra.Data.Entities
Imports Sydatra.Rules.Internals

Namespace Library

    '   [term(doc-type)]
    '       : Assigns the type of a document, or returns the type of a document. 
    '   [/term]
    Friend NotInheritable Class DocTypeTerm
        Inherits StringTerm


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New("doc-type", 0, 0)
            End Sub


            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New DocTypeTerm(node)
            End Function


        End Class


        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub


        Public Overrides Sub AssignTo(ByVal ctx As Sydatra.Rules.Context, ByVal that As Term)
            ' DirectCast fails if the context is not an EntityContext; when no file is resolved,
            ' the assignment is silently skipped.
            Dim fl As Files.File = DirectCast(ctx, EntityContext).GetFile(Node)
            If fl Is Nothing Then Return

            Dim customid As String = that.GetString(ctx)
            ' A blank value leaves the current document type unchanged rather than clearing it.
            If String.IsNullOrWhiteSpace(customid) Then Return

            Dim dt As Files.DocumentType = ElementWithCustomId(Of Files.DocumentType, Integer).Load(customid)
            ' An unknown custom id raises a RuleException that names the id and points at this
            ' node.
            If dt Is Nothing Then Throw New Sydatra.Rules.RuleException(Node, "Document Type '{0}' not found.", customid)

            fl.DocType = dt
        End Sub


        Protected Overrides Function GetStringValue(ByVal ctx As Sydatra.Rules.Context) As String
            Dim fl As Files.File = DirectCast(ctx, EntityContext).GetFile(Node)
            If fl Is Nothing Then Return Nothing
            If fl.DocType Is Nothing Then Return Nothing

            Dim dt As Files.DocumentType = fl.DocType
            ' A document type with a blank custom id reads as Nothing, the same result as a file
            ' with no type.
            If String.IsNullOrWhiteSpace(dt.CustomId) Then Return Nothing

            Return dt.CustomId
        End Function


    End Class

End Namespace
