' Exposes a file's document type to rules as a string, keyed by the type's CustomId. Reads return
' the id for the file the context resolves for this node; assignment looks up the given id and
' sets that file's type.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class DocTypeTerm
        Inherits StringTerm


        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Sub AssignTo(ctx As Sydatra.Rules.Context, that As Term)
            ' When the context resolves no file for this node, the assignment is silently dropped.
            Dim file = (DirectCast(ctx, EntityContext)).GetFile(Node)
            If file Is Nothing Then Return

            Dim value = that.GetString(ctx)
            ' A blank or whitespace value leaves the current document type unchanged rather than
            ' clearing it.
            If String.IsNullOrWhiteSpace(value) Then Return

            Dim type = DocumentType.Load(value)

            ' An unknown id fails the rule instead of being ignored.
            If type Is Nothing Then Throw New RuleException(Node, "Document Type '{0}' not found.", value)

            file.DocType = type
        End Sub

        Public Overrides Function GetString(ctx As Sydatra.Rules.Context) As String
            Dim file = (DirectCast(ctx, EntityContext)).GetFile(Node)
            If file Is Nothing Then Return Nothing

            Return file.DocType?.CustomId
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New(
                "doc-type",
                minSubTerms:=0, maxSubTerms:=0
            )
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DocTypeTerm(node)
            End Function
        End Class

    End Class
End Namespace
