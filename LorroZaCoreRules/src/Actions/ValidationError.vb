' Adds a validation error to the entity context. The "type" attribute, Extension by default,
' selects how the error is tied to a field. Extension errors carry an integer column Id loaded
' through LoadExtensionColumn. Context errors carry a string ID. Any other type carries no ID. The
' ID comes from an id term evaluated at run time or from the node, and when an id term exists it
' is left out of the message sub-terms. A message that formats to Nothing becomes "Error!".
Imports Sydatra.Rules
Imports Sydatra.Data.Entities
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Actions

    Friend NotInheritable Class [ValidationError]
        Inherits ActionBase

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly Type As Validation.FieldType

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            ' Get FieldType
            Me.Type = node.GetEnum(Of Validation.FieldType)("type", Validation.FieldType.Extension)

            ' For any type other than Extension and Context, neither ID nor IDTerm is set, so
            ' GetSubTerms returns every sub-term.
            If (Me.Type = Validation.FieldType.Extension) Then
                Me.IDTerm = node.GetTerm("id", False)
                If (Me.IDTerm Is Nothing) Then
                    ' Extension errors fall back to the node's column ID, while Context errors
                    ' below fall back to its plain ID.
                    Me.ID = node.GetColumnID
                End If

            ElseIf (Me.Type = Validation.FieldType.Context) Then
                Me.IDTerm = node.GetTerm("id", False)
                If (Me.IDTerm Is Nothing) Then
                    Me.ID = node.GetID
                End If
            End If

        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            Dim etx = DirectCast(ctx, EntityContext)
            Dim sMessage = ctx.Format(Me.Node, Me.GetSubTerms)
            ' The fallback applies only to Nothing. An empty formatted string is kept as it is.
            If (sMessage Is Nothing) Then sMessage = "Error!"

            If (Me.Type = Validation.FieldType.Extension) Then
                etx.ValidationErrors.Add(Me.Type, sMessage, Me.GetColumnID(etx))

            ElseIf (Me.Type = Validation.FieldType.Context) Then
                etx.ValidationErrors.Add(Me.Type, sMessage, Me.GetContextID(ctx))

            Else
                etx.ValidationErrors.Add(Me.Type, sMessage)

            End If

            Return Control.None
        End Function

        Private Function GetColumnID(ByVal etx As EntityContext) As Integer
            ' LoadExtensionColumn is given both the fixed ID and the term, and the loaded column's
            ' Id is reported.
            Return etx.LoadExtensionColumn(Me.Node, Me.ID, Me.IDTerm).Id
        End Function

        Private Function GetContextID(ByVal ctx As Context) As String
            If (Me.IDTerm Is Nothing) Then
                Return Me.ID
            Else
                Dim sID = Me.IDTerm.GetString(ctx)
                If (String.IsNullOrWhiteSpace(sID)) Then
                    ' The exception points at the id term's own node, not at the action node.
                    Throw New RuleException(Me.IDTerm.Node, "ID sub-term must have a value.")
                Else
                    Return sID
                End If
            End If
        End Function

        Private Function GetSubTerms() As TermCollection
            If (Me.IDTerm Is Nothing) Then
                Return Me.Node.SubTerms
            Else
                ' Skipping one element assumes the id term is the first sub-term, so it never
                ' appears in the message.
                Return New TermCollection(Me.Node.SubTerms.Skip(1))
            End If
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("validation-error", 0, Integer.MaxValue, 0, 0)
                Me.RegisterStringTerm("id", 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New ValidationError(node)
            End Function

        End Class

    End Class

End Namespace
