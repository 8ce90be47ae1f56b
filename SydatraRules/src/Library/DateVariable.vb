' Holds a date rule variable stored either in this object or in the Context under its ID. The
' constructor chooses the storage by binding the GetVariable and SetVariable delegates, and only
' then calls InitValue. From that point on, reading, assigning and comparing all go through the
' bound pair. Undefine only removes a context entry and does nothing for local storage.
Imports Sydatra.Rules.Internals

Namespace Library

	Friend NotInheritable Class DateVariable
		Inherits DateTerm

		Implements Sydatra.Rules.Internals.IVariable

		Private ReadOnly VariableID As String
		''' <summary>
		''' Chosen once from isContext in the constructor and never null afterwards, so the other
		''' members never branch on the storage kind.
		''' </summary>
		Private ReadOnly GetVariable As Func(Of Context, Date?)
		Private ReadOnly SetVariable As Action(Of Context, Date?)

		''' <summary>
		''' Backing value for non-context variables only, Nothing until first set.
		''' </summary>
		Private LocalValue As Date?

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

			' Relies on GetVariable and SetVariable already being assigned above.
			InitValue(ctx)
		End Sub

		Public Overrides Sub AssignTo(ctx As Context, that As Term)
			' The source term is evaluated within ctx.ArgDepth, and a Nothing result clears the
			' variable rather than being skipped.
			ctx.ArgDepth.Invoke(Sub()
									SetVariable.Invoke(ctx, that.GetDate(ctx))
								End Sub)
		End Sub

		''' <summary>
		''' Nothing on either side yields Nothing, and the other term is not read when this one is
		''' empty. An earlier date compared with a later one gives a negative result.
		''' </summary>
		Public Overrides Function CompareTo(ctx As Context, that As Term, ignoreCase As Boolean) As Integer?
			Dim this_val = GetDate(ctx)

			If this_val Is Nothing Then
				Return Nothing
			End If

			Dim that_val = ctx.ArgDepth.Invoke(Function() that.GetDate(ctx))

			If that_val Is Nothing Then
				Return Nothing
			End If

			Return this_val.Value.CompareTo(that_val.Value)
		End Function

		Protected Overrides Function GetDateValue(ByVal ctx As Context) As Date?
			Return GetVariable.Invoke(ctx)
		End Function

		''' <summary>
		''' Local variables keep their LocalValue.
		''' </summary>
		Friend Sub Undefine(ByVal ctx As Context) Implements IVariable.Undefine
			If Me.IsContext = True Then
				ctx.Values.Remove(VariableID)
			End If
		End Sub

		''' <summary>
		''' The first sub-term wins over a literal on the node. With neither, the value read is
		''' stored back unchanged, which keeps an existing context entry and leaves a local variable
		''' at Nothing.
		''' </summary>
		Private Sub InitValue(ByVal ctx As Context)
			If Me.Node.SubTerms.Count > 0 Then
				AssignTo(ctx, Me.Node.SubTerms(0))

			ElseIf Me.Node.HasValue = True Then
				SetVariable.Invoke(ctx, Me.Node.GetDateValue)

			Else
				SetVariable.Invoke(ctx, GetVariable.Invoke(ctx))

			End If
		End Sub

		Private Function GetLocalValue(ctx As Context) As Date?
			Return Me.LocalValue
		End Function

		Private Sub SetLocalValue(ctx As Context, value As Date?)
			Me.LocalValue = value
		End Sub

		Private Function GetContextValue(ctx As Context) As Date?
			Return ctx.GetDate(VariableID)
		End Function

		Private Sub SetContextValue(ctx As Context, val As Date?)
			ctx.SetDate(VariableID, val)
		End Sub

	End Class

End Namespace
