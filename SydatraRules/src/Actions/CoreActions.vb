' Implements the core statement actions of the rule language: defining and removing functions,
' procedures and variables, raising and handling errors, blocks, branching, switch and procedure
' calls. Each action class is paired with a nested Factory that registers one or more keywords and
' builds the action from a parsed TreeNode. Settings such as IDs and types are read once at
' construction, while Execute does the work against the shared Context each time it runs. Execute
' returns a Control value: Continue lets the enclosing block go on, and Break and Abort are passed
' up, in several actions through ConsumeBreak. Definitions go to the context's Functions,
' Procedures and Variables tables, and error handling works through its Exceptions stack.
Imports Sydatra.Rules.Internals
Imports Sydatra.Rules.Internals.ActionFactory

Namespace Actions

	Friend NotInheritable Class DefineFunction
		Inherits ActionBase

		Private ReadOnly ID As String

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			ID = node.GetID()
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			' Registers the node's first sub-term as the function body, under the ID read at
			' construction.
			ctx.Functions.Define(Node, ID, Node.SubTerms(0))
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("define-func", 1, 1)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New DefineFunction(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class DefineProcedure
		Inherits ActionBase

		Private ReadOnly ID As String

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			ID = node.GetID()
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			' The procedure body is a Block over this same node, so each call runs the node's
			' sub-actions through ctx.ExecuteBlock.
			ctx.Procedures.Define(Node, ID, New Block(Node))
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("define-proc", 0, 0, 1, Integer.MaxValue)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New DefineProcedure(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class DefineVariable
		Inherits ActionBase

		Private ReadOnly ID As String

		Private ReadOnly Type As DataType

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			ID = node.GetID()
			Type = node.GetDataType()
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim var = CreateVariable(ctx)
			ctx.Variables.Define(Node, ID, var)
			Return Control.Continue
		End Function

		''' <summary>
		''' Picks the variable class from the DataType read at construction, and argsNode passes the
		''' node's sub-terms to that class. A context variable is rejected unless ctx.ScopeStack
		''' reports the node as global. This check runs in Execute, so the error appears when the
		''' definition runs, not when it is parsed. An unsupported type raises RuleException with
		''' the type in the message.
		''' </summary>
		Private Function CreateVariable(ctx As Context) As IVariable
			Dim isContext = Node.IsContext

			If isContext Then
				If Not ctx.ScopeStack.IsGlobal(Node) Then
					Throw New RuleException(Node, My.Resources.ERR_VAR_CONTEXT_NOT_ALLOWED)
				End If
			End If
			Dim argsNode As New TreeNode(Node, Node.SubTerms)
			Select Case Type
				Case DataType.Boolean
					Return New Terms.BooleanVariable(ctx, argsNode, ID, isContext)
				Case DataType.Date
					Return New Terms.DateVariable(ctx, argsNode, ID, isContext)
				Case DataType.Decimal
					Return New Terms.DecimalVariable(ctx, argsNode, ID, isContext)
				Case DataType.Integer
					Return New Terms.IntegerVariable(ctx, argsNode, ID, isContext)
				Case DataType.Long
					Return New Terms.LongVariable(ctx, argsNode, ID, isContext)
				Case DataType.String
					Return New Terms.StringVariable(ctx, argsNode, ID, isContext)
				Case Else
					Throw New RuleException(Node, My.Resources.ERR_VAR_INVALID_TYPE, Type)
			End Select
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New({"define", "define-var"}, 0, 1)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New DefineVariable(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class UndefineFunction
		Inherits ActionBase

		Private ReadOnly ID As String

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			ID = node.GetID()
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			ctx.Functions.Undefine(Node, ID)
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("undefine-func", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New UndefineFunction(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class UndefineProcedure
		Inherits ActionBase

		Private ReadOnly ID As String

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			ID = node.GetID()
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			ctx.Procedures.Undefine(Node, ID)
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("undefine-proc", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New UndefineProcedure(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class UndefineVariable
		Inherits ActionBase

		Private ReadOnly ID As String

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			ID = node.GetID()
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			ctx.Variables.Undefine(Node, ID)
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New({"undefine", "undefine-var"}, 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New UndefineVariable(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class ReThrow
		Inherits ActionBase

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			' Calls ctx.Exceptions.ReThrow(Node) and then returns Break, which ends the enclosing
			' block. After its catch block finishes, TryCatch calls the parameterless
			' ctx.Exceptions.ReThrow() and rethrows the caught exception when that call returns
			' True.
			ctx.Exceptions.ReThrow(Node)
			Return Control.Break
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("rethrow", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New ReThrow(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class [Throw]
		Inherits ActionBase

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			' The message is the node's sub-terms formatted by ctx.Format, or the fixed text
			' "Fail!" when Format gives Nothing. Execute always throws, so it never returns a
			' Control value.
			Throw New RuleException(Node, If(ctx.Format(Node, Node.SubTerms), "Fail!"))
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New({"throw", "fail"}, 0, Integer.MaxValue)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New [Throw](node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class TryCatch
		Inherits ActionBase

		Private ReadOnly TryBlock As Action

		Private ReadOnly CatchBlock As Action

		Private ReadOnly FinallyBlock As Action

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			' The try action is required, while catch and finally are optional and may be Nothing.
			' Execute checks both before using them.
			TryBlock = node.GetAction("try")
			CatchBlock = node.GetAction("catch", False)
			FinallyBlock = node.GetAction("finally", False)
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim result = Control.Continue
			Try
				result = TryBlock.Execute(ctx)
			Catch ex As Exception
				' Without a catch block the original exception propagates unchanged, and only the
				' finally block below still runs.
				If CatchBlock Is Nothing Then Throw
				' Pushing the exception makes it current for actions inside the catch block, such
				' as rethrow. The Pop in the inner Finally keeps the stack balanced even if the
				' catch block itself throws.
				ctx.Exceptions.Push(ex)
				Try
					result = CatchBlock.Execute(ctx)
					' True means the catch block asked to rethrow, so the original exception
					' propagates after Pop runs.
					If ctx.Exceptions.ReThrow() Then Throw
				Finally
					ctx.Exceptions.Pop()
				End Try
			Finally
				' The finally block runs on every path, including a propagating exception, in
				' which case its result is discarded. Otherwise only Abort from it replaces the
				' try or catch result, and Break or Continue from it is ignored. Example: try
				' returns Break and finally returns Continue, so result stays Break.
				If FinallyBlock IsNot Nothing Then
					Dim finallyResult = FinallyBlock.Execute(ctx)
					If finallyResult = Control.Abort Then
						result = Control.Abort
					End If
				End If
			End Try

			Return ConsumeBreak(result)
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("try", 0, 0, 2, 3)

				RegisterLocalAction("try", 0, 0, Nothing)
				RegisterLocalAction("catch", 1, 1, Nothing)
				RegisterLocalAction("finally", 1, 2, Nothing)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New TryCatch(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class Abort
		Inherits ActionBase

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			Return Control.Abort
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("abort", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New Abort(node)
			End Function
		End Class
	End Class

	''' <summary>
	''' Runs the node's sub-actions through ctx.ExecuteBlock. Its constructor is Friend so that
	''' DefineProcedure can wrap a node as a procedure body.
	''' </summary>
	Friend NotInheritable Class Block
		Inherits ActionBase

		Friend Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			Return ctx.ExecuteBlock(Node)
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("block", 0, 0, 0, Integer.MaxValue)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New Block(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class Break
		Inherits ActionBase

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			Return Control.Break
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("break", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New Break(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class IfThenElse
		Inherits ActionBase

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			' GetBoolean yields a nullable value, and a condition with no value counts as false.
			' In that case the else branch runs if it exists; otherwise the method returns
			' Continue. The chosen branch's result is returned unchanged, so Break and Abort reach
			' the enclosing block.
			Dim condition = Node.SubTerms(0).GetBoolean(ctx)

			If condition.HasValue AndAlso condition.Value Then
				Return Node.SubActions(0).Execute(ctx)
			ElseIf Node.SubActions.Count > 1 Then
				Return Node.SubActions(1).Execute(ctx)
			Else
				Return Control.Continue
			End If
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("if", 1, 1, 1, 2)

				RegisterLocalTerm("condition", Nothing)
				RegisterLocalAction("then", 0, 0, Nothing)
				RegisterLocalAction("else", 1, 1, Nothing)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New IfThenElse(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class InvokeProcedure
		Inherits ActionBase

		Private ReadOnly ID As String

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			ID = node.GetID()
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			' The procedure is looked up by ID in ctx.Procedures on each run, so the call uses
			' whatever definition is current at that time.
			Return ConsumeBreak(ctx.Procedures.Execute(Node, ID))
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("proc", 0, Integer.MaxValue)

				' Sub-terms under the arg keyword are built by ArgTerm's factory.
				RegisterLocalTerm("arg", ArgTerm.Factory.Instance)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New InvokeProcedure(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class NOP
		Inherits ActionBase

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("nop", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New NOP(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class [Switch]
		Inherits ActionBase

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			CaseActions = node.GetActions("case", 1)
			ElseAction = node.GetAction("else", False)
			CompareAll = node.GetBoolean("all", False)
			IgnoreCase = node.IgnoreCase
		End Sub

		Private ReadOnly CaseActions As List(Of Action)

		Private ReadOnly ElseAction As Action

		''' <summary>
		''' These initializers run before the constructor body, which then overwrites both fields.
		''' </summary>
		Private ReadOnly CompareAll As Boolean = False

		Private ReadOnly IgnoreCase As Boolean = False

		Private NotInheritable Class CaseAction
			Inherits ActionBase

			Private Sub New(node As TreeNode)
				MyBase.New(node)
			End Sub

			''' <summary>
			''' A case matches when any of its sub-terms compares equal to the control term, meaning
			''' CompareTo returns 0. A comparison that gives no value counts as a miss. Example:
			''' case terms 1 and 2 against control 2 match on the second term.
			''' </summary>
			Friend Function Matches(ctx As Context, control As Term, ignoreCase As Boolean) As Boolean
				For Each term In Node.SubTerms
					Dim result = control.CompareTo(ctx, term, ignoreCase)
					If result.HasValue AndAlso result.Value = 0 Then Return True
				Next
				Return False
			End Function

			Protected Overrides Function Execute(ctx As Context) As Control
				Return ctx.ExecuteBlock(Node)
			End Function

			Friend NotInheritable Class Factory
				Inherits ActionFactory

				Friend Sub New()
					MyBase.New(1, Integer.MaxValue, 1, Integer.MaxValue)
				End Sub

				Public Overrides Function Create(node As TreeNode) As Action
					Return New CaseAction(node)
				End Function
			End Class
		End Class

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim matched = False
			Dim controlTerm = Node.SubTerms(0)
			' When the control term has no value, no case is tried, so the else action runs if
			' present.
			If controlTerm.HasValue(ctx) Then
				For Each [case] In CaseActions
					' DirectCast is valid because the case keyword is registered with
					' CaseAction.Factory, so each entry of CaseActions is a CaseAction.
					Dim ca = DirectCast([case], CaseAction)
					If ca.Matches(ctx, controlTerm, IgnoreCase) Then
						Dim result = [case].Execute(ctx)
						' Without all, the first matching case ends the switch. With all, every
						' matching case runs in order, and the first one that returns something
						' other than Continue ends the switch with that result.
						If Not CompareAll OrElse result <> Control.Continue Then Return ConsumeBreak(result)
						matched = True
					End If
				Next
			End If

			' Else runs only when no case matched. With all set, it is skipped once any case has
			' run.
			If Not matched AndAlso ElseAction IsNot Nothing Then Return ConsumeBreak(ElseAction.Execute(ctx))

			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New({"switch", "select"}, 1, 1, 1, Integer.MaxValue)

				RegisterLocalTerm("on", Nothing)
				RegisterLocalAction("case", New CaseAction.Factory())
				RegisterLocalAction("else", Nothing)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New [Switch](node)
			End Function
		End Class
	End Class
End Namespace
