' Term proxy that resolves a system variable at evaluation and hands back a typed term that reads
' its value. The name comes from the first sub-term, or else from a name attribute checked when
' the rule is built, or else the entity context's current variable is used. GetTarget picks a
' boolean, date, decimal or string wrapper by the variable's type. Each wrapper reads either the
' current or the old value, according to the node's setting.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Variables
Imports LorroZa.Services.Variables

Namespace Library
	Friend NotInheritable Class SystemVariableTerm
		Inherits TermProxy

#Region " Object Model "

		Private ReadOnly Name As String
		Private ReadOnly NameTerm As Term

		Private ReadOnly OldValue As Boolean

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			' A sub-term name can only be known at evaluation. A literal name is checked here, so
			' a wrong name fails when the rule is built rather than when it runs.
			If node.SubTerms.Count > 0 Then
				NameTerm = node.SubTerms(0)

			ElseIf node.HasName() Then
				Name = node.GetName()
				If Not SystemVariable.Exists(Name) Then
					Throw New RuleException(node, "System variable not found: {0}", Name)
				End If
			End If

			' Handed to whichever wrapper is built, which passes it on to the variable's getter.
			OldValue = node.UseOldValue()
		End Sub

#End Region

		''' <summary>
		''' A new wrapper is built on every evaluation, since the variable and its type can change
		''' between calls when the name comes from a sub-term or from the context.
		''' </summary>
		Protected Overrides Function GetTarget(ctx As Context) As Term
			Dim var = GetVariable(ctx)

			Select Case var.Type
				Case VariableType.Boolean
					Return New BooleanVariable(Me.Node, var, Me.OldValue)
				Case VariableType.Date
					Return New DateVariable(Me.Node, var, Me.OldValue)
				Case VariableType.Number
					Return New DecimalVariable(Me.Node, var, Me.OldValue)
				Case VariableType.String
					Return New StringVariable(Me.Node, var, Me.OldValue)
				Case Else
					' Any variable type outside the four handled ones fails at evaluation, not at
					' build time.
					Throw New RuleException(Me.Node, "System variable type not supported: {0}", var.Type)
			End Select
		End Function

		Private Function GetVariable(ctx As Context) As SystemVariable
			Dim etx = DirectCast(ctx, EntityContext)

			Dim varName As String = Me.Name

			'Get name from term?
			If NameTerm IsNot Nothing Then
				varName = NameTerm.GetString(ctx)

				' A blank evaluated name is an error; it does not fall back to the context
				' variable.
				If String.IsNullOrWhiteSpace(varName) Then
					Throw New RuleException(NameTerm.Node, "Name term must have a value.")
				End If

			ElseIf String.IsNullOrWhiteSpace(varName) Then
				'Get name from context variable?
				If etx.Variable Is Nothing Then
					Throw New RuleException(Node, "Name attribute is required.")
				End If

				' The context variable is returned as it is, without going through
				' SystemVariable.Load.
				Return etx.Variable
			End If

			'Load variable
			Dim sysVar = SystemVariable.Load(varName)
			' A literal name checked in the constructor is looked up again here, and a sub-term
			' name is checked only here.
			If sysVar Is Nothing Then
				Throw New RuleException(Node, "System variable not found: {0}", varName)
			End If

			Return sysVar
		End Function

#Region " Factory "

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("sys-var", 0, 1)

				RegisterStringTerm("name")
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New SystemVariableTerm(node)
			End Function
		End Class

#End Region

		''' <summary>
		''' The four wrappers differ only in base type and getter. Each keeps the variable and the
		''' old-value flag fixed at creation and ignores the evaluation context.
		''' </summary>
		Private NotInheritable Class BooleanVariable
			Inherits BooleanTerm

			Private ReadOnly OldValue As Boolean
			Private ReadOnly Target As SystemVariable

			Friend Sub New(node As TreeNode, target As SystemVariable, oldValue As Boolean)
				MyBase.New(node)

				Me.Target = target
				Me.OldValue = oldValue
			End Sub

			Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
				Return Target.GetBooleanValue(OldValue)
			End Function
		End Class

		Private NotInheritable Class DateVariable
			Inherits DateTerm

			Private ReadOnly OldValue As Boolean
			Private ReadOnly Target As SystemVariable

			Friend Sub New(node As TreeNode, target As SystemVariable, oldValue As Boolean)
				MyBase.New(node)

				Me.Target = target
				Me.OldValue = oldValue
			End Sub

			Protected Overrides Function GetDateValue(ctx As Context) As Date?
				Return Target.GetDateValue(OldValue)
			End Function
		End Class

		Private NotInheritable Class DecimalVariable
			Inherits DecimalTerm

			Private ReadOnly OldValue As Boolean
			Private ReadOnly Target As SystemVariable

			Friend Sub New(node As TreeNode, target As SystemVariable, oldValue As Boolean)
				MyBase.New(node)

				Me.Target = target
				Me.OldValue = oldValue
			End Sub

			Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?
				Return Target.GetDecimalValue(OldValue)
			End Function
		End Class

		Private NotInheritable Class StringVariable
			Inherits StringTerm

			Private ReadOnly OldValue As Boolean
			Private ReadOnly Target As SystemVariable

			Friend Sub New(node As TreeNode, target As SystemVariable, oldValue As Boolean)
				MyBase.New(node)

				Me.Target = target
				Me.OldValue = oldValue
			End Sub

			Protected Overrides Function GetStringValue(ctx As Context) As String
				Dim value As String = Target.GetStringValue(OldValue)
				' Blank or whitespace-only values become Nothing, so rules see an empty string
				' variable as having no value.
				If String.IsNullOrWhiteSpace(value) Then
					Return Nothing
				End If

				Return value
			End Function
		End Class

	End Class
End Namespace
