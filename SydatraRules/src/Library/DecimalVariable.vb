' Holds a decimal rule variable kept either locally or in the Context keyed by VariableID. The
' storage is selected by isContext in the constructor, which binds a getter/setter delegate pair
' before seeding the initial value. AssignTo, CompareTo and GetDecimalValue use only those
' delegates, and Undefine removes the value only when it lives in the Context.
Imports Sydatra.Rules.Internals

Namespace Library

	Friend NotInheritable Class DecimalVariable
		Inherits DecimalTerm

		Implements Sydatra.Rules.Internals.IVariable

		Private ReadOnly VariableID As String
		''' <summary>
		''' Set once in the constructor to the context or the local accessors; every read and write
		''' of the value passes through this pair.
		''' </summary>
		Private ReadOnly GetVariable As Func(Of Context, Decimal?)
		Private ReadOnly SetVariable As Action(Of Context, Decimal?)

		''' <summary>
		''' Storage for a local variable; unused when the value lives in the Context.
		''' </summary>
		Private LocalValue As Decimal?

		Friend ReadOnly Property DataType As DataType Implements IVariable.DataType
		Friend ReadOnly Property IsContext As Boolean Implements IVariable.IsContext

		Friend Sub New(ByVal ctx As Context, ByVal node As Sydatra.Rules.Internals.TreeNode, ByVal id As String, ByVal dataType As Sydatra.Rules.Internals.DataType, ByVal isContext As Boolean)
			MyBase.New(node)

			Me.VariableID = id

			Me._DataType = dataType
			Me._IsContext = isContext

			If isContext = True Then
				Me.GetVariable = AddressOf GetContextValue
				Me.SetVariable = AddressOf SetContextValue

			Else
				Me.GetVariable = AddressOf GetLocalValue
				Me.SetVariable = AddressOf SetLocalValue

			End If

			' Has to follow the delegate assignments, since InitValue calls both of them.
			InitValue(ctx)
		End Sub

		Public Overrides Sub AssignTo(ctx As Context, that As Term)
			' The other term's decimal is read within ctx.ArgDepth and stored as-is, so Nothing
			' empties the variable.
			ctx.ArgDepth.Invoke(Sub()
									SetVariable.Invoke(ctx, that.GetDecimal(ctx))
								End Sub)
		End Sub

		''' <summary>
		''' Short-circuits to Nothing when this value is missing, before the other term is
		''' evaluated, and likewise when the other is missing. Example: 1.5 against 2 gives -1, and
		''' 2 against 2 gives 0.
		''' </summary>
		Public Overrides Function CompareTo(ctx As Context, that As Term, ignoreCase As Boolean) As Integer?
			Dim this_val = GetDecimal(ctx)

			If this_val Is Nothing Then
				Return Nothing
			End If

			Dim that_val = ctx.ArgDepth.Invoke(Function() that.GetDecimal(ctx))

			If that_val Is Nothing Then
				Return Nothing
			End If

			Return this_val.Value.CompareTo(that_val.Value)
		End Function

		Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
			Return GetVariable.Invoke(ctx)
		End Function

		''' <summary>
		''' Nothing happens for a local variable.
		''' </summary>
		Friend Sub Undefine(ByVal ctx As Context) Implements IVariable.Undefine
			If Me.IsContext = True Then
				ctx.Values.Remove(VariableID)
			End If
		End Sub

		''' <summary>
		''' Tries the first sub-term, then the node's own literal. Failing both, it rewrites the
		''' current value, so an existing context entry survives and a local one becomes Nothing.
		''' Only SubTerms(0) is used.
		''' </summary>
		Private Sub InitValue(ByVal ctx As Context)
			If Me.Node.SubTerms.Count > 0 Then
				AssignTo(ctx, Me.Node.SubTerms(0))

			ElseIf Me.Node.HasValue = True Then
				SetVariable.Invoke(ctx, Me.Node.GetDecimalValue)

			Else
				SetVariable.Invoke(ctx, GetVariable.Invoke(ctx))

			End If
		End Sub

		Private Function GetLocalValue(ctx As Context) As Decimal?
			Return Me.LocalValue
		End Function

		Private Sub SetLocalValue(ctx As Context, value As Decimal?)
			Me.LocalValue = value
		End Sub

		Private Function GetContextValue(ctx As Context) As Decimal?
			Return ctx.GetDecimal(VariableID)
		End Function

		Private Sub SetContextValue(ctx As Context, val As Decimal?)
			ctx.SetDecimal(VariableID, val)
		End Sub

	End Class

End Namespace
