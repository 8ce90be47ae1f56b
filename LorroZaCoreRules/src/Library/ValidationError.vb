' Rule action that records a validation error in the entity context and then continues. The
' message is formatted from the node and its sub-terms, leaving out any ID term. The type
' attribute decides whether the error is tied to an extension column, to a context ID, or to
' neither. The constructor reads only the ID source the chosen type needs, and Execute resolves
' it.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library
	Friend NotInheritable Class ValidationError
		Inherits ActionBase

#Region " Object Model "

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term
		Private ReadOnly Type As Validation.FieldType

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			' The default type, Extension, reads no ID and uses the Add overload without one.
			Type = node.GetEnum(Of Validation.FieldType)("type", Validation.FieldType.Extension)

			If Type = Validation.FieldType.Column Then
				'Get ID term?
				IDTerm = node.GetTerm("id", False)

				'Get column ID?
				If IDTerm Is Nothing Then
					ID = node.GetColumnID()
				End If

			ElseIf Type = Validation.FieldType.Context Then
				'Get ID term?
				IDTerm = node.GetTerm("id", False)

				'Get ID?
				If IDTerm Is Nothing Then
					ID = node.GetID()
				End If
			End If
		End Sub

#End Region

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim etx As EntityContext = DirectCast(ctx, EntityContext)

			' A Nothing from Format falls back to a fixed message, so every recorded error has
			' text.
			Dim err As String = If(ctx.Format(Node, GetSubTerms()), "Error!")

			If Type = Validation.FieldType.Column Then
				etx.ValidationErrors.Add(Type, err, GetColumnID(etx))

			ElseIf Type = Validation.FieldType.Context Then
				etx.ValidationErrors.Add(Type, err, GetContextID(ctx))

			Else
				etx.ValidationErrors.Add(Type, err)
			End If

			Return Control.Continue
		End Function

		''' <summary>
		''' The column is loaded on each run, so an ID sub-term can pick a different column each
		''' time.
		''' </summary>
		Private Function GetColumnID(etx As EntityContext) As Integer
			Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
			Return col.Id
		End Function

		''' <summary>
		''' A literal ID is returned without a blank check, unlike a sub-term ID.
		''' </summary>
		Private Function GetContextID(ctx As Context) As String
			'ID as attribute?
			If IDTerm Is Nothing Then
				Return ID
			End If

			'ID as term...
			Dim termID As String = IDTerm.GetString(ctx)
			If String.IsNullOrWhiteSpace(termID) Then
				Throw New RuleException(IDTerm.Node, "ID sub-term must have a value.")
			End If

			Return termID
		End Function

		''' <summary>
		''' When an ID term exists, the first sub-term is dropped, on the basis that the ID term is
		''' that first sub-term. This keeps it out of message formatting.
		''' </summary>
		Private Function GetSubTerms() As TermCollection
			'No ID as term?
			If IDTerm Is Nothing Then
				Return Node.SubTerms
			End If

			'Remove ID term as subterm.
			Return New TermCollection(Node.SubTerms.Skip(1))
		End Function

#Region " Factory "

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("validation-error", 0, Integer.MaxValue, 0, 0)

				RegisterStringTerm("id", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New ValidationError(node)
			End Function
		End Class

#End Region
	End Class
End Namespace
