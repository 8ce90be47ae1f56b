' Holds a boolean rule variable whose value lives either in a private field or in the Context
' under VariableID. The constructor picks the storage once by binding GetVariable and SetVariable,
' then seeds the value. Every later read, assignment and comparison goes through those two
' delegates without checking IsContext again. Undefine clears only context storage.
Imports Sydatra.Rules.Internals

Namespace Library

	Friend NotInheritable Class BooleanVariable
		Inherits BooleanTerm

		Implements Sydatra.Rules.Internals.IVariable

		Private ReadOnly VariableID As String
		''' <summary>
		''' Bound in the constructor to either the local pair or the context pair of accessors, and
		''' never rebound afterwards.
		''' </summary>
		Private ReadOnly GetVariable As Func(Of Context, Boolean?)
		Private ReadOnly SetVariable As Action(Of Context, Boolean?)

		''' <summary>
		''' Used only when IsContext is False; it stays Nothing until a value is stored through
		''' SetLocalValue.
		''' </summary>
		Private LocalValue As Boolean?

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

			' Must come after the delegates are bound, because InitValue reads and writes through
			' them.
			InitValue(ctx)
		End Sub

		Public Overrides Sub AssignTo(ctx As Context, that As Term)
			' The other term is read inside ctx.ArgDepth, and its result, including Nothing,
			' replaces the stored value.
			ctx.ArgDepth.Invoke(Sub()
									SetVariable.Invoke(ctx, that.GetBoolean(ctx))
								End Sub)
		End Sub

		''' <summary>
		''' Returns Nothing if either side has no value. The right side is read only when the left
		''' side has one. Example: True against False gives 1, and False against True gives -1.
		''' </summary>
		Public Overrides Function CompareTo(ctx As Context, that As Term, ignoreCase As Boolean) As Integer?
			Dim this_val = GetBoolean(ctx)

			If this_val Is Nothing Then
				Return Nothing
			End If

			Dim that_val = ctx.ArgDepth.Invoke(Function() that.GetBoolean(ctx))

			If that_val Is Nothing Then
				Return Nothing
			End If

			Return this_val.Value.CompareTo(that_val.Value)
		End Function

		Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
			Return GetVariable.Invoke(ctx)
		End Function

		''' <summary>
		''' A local variable keeps its LocalValue here.
		''' </summary>
		Friend Sub Undefine(ByVal ctx As Context) Implements IVariable.Undefine
			If Me.IsContext = True Then
				ctx.Values.Remove(VariableID)
			End If
		End Sub

		''' <summary>
		''' Sources are tried in order: the first sub-term, then the node's literal, otherwise the
		''' current value is written back. A context variable therefore keeps an existing entry
		''' under its ID, and a local one stores Nothing. Sub-terms after the first are ignored.
		''' </summary>
		Private Sub InitValue(ByVal ctx As Context)
			If Me.Node.SubTerms.Count > 0 Then
				AssignTo(ctx, Me.Node.SubTerms(0))

			ElseIf Me.Node.HasValue = True Then
				SetVariable.Invoke(ctx, Me.Node.GetBooleanValue)

			Else
				SetVariable.Invoke(ctx, GetVariable.Invoke(ctx))

			End If
		End Sub

		Private Function GetLocalValue(ctx As Context) As Boolean?
			Return Me.LocalValue
		End Function

		Private Sub SetLocalValue(ctx As Context, value As Boolean?)
			Me.LocalValue = value
		End Sub

		Private Function GetContextValue(ctx As Context) As Boolean?
			Return ctx.GetBoolean(VariableID)
		End Function

		Private Sub SetContextValue(ctx As Context, val As Boolean?)
			ctx.SetBoolean(VariableID, val)
		End Sub

	End Class

End Namespace
