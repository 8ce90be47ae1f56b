' Provides the lookup order shared by the typed scope classes. GetScope picks the scope where a
' node's definitions go, and GetScopes yields, in order, the scopes to search for a node. That
' order depends on whether the node is marked global or local, and on Context.ArgDepth, which
' ArgRef raises through ArgDepth.Execute while it evaluates an argument.
Namespace Internals
	Friend MustInherit Class ScopeBase
		Protected ReadOnly Context As Context
		Private ReadOnly Property ArgDepth As Integer
			Get
				Return Context.ArgDepth.Current
			End Get
		End Property
		Private ReadOnly Property GlobalScope As Scope
			Get
				Return ScopeStack.GlobalScope
			End Get
		End Property
		Private ReadOnly Property ScopeStack As ScopeStack
			Get
				Return Context.ScopeStack
			End Get
		End Property
		Protected Sub New(ByVal ctx As Context)
			Context = ctx
		End Sub
		Protected Function GetScope(ByVal node As TreeNode) As Scope
			Return ScopeStack.GetScope(node)
		End Function
		Protected Iterator Function GetScopes(ByVal node As TreeNode) As IEnumerable(Of Scope)
			' A global node searches the global scope and nothing else.
			If node.IsGlobal() Then
				Yield GlobalScope
			ElseIf ArgDepth > 0 Then
				For Each scope In ScopeStack.Skip(ArgDepth)
					Yield scope
				Next
				Yield GlobalScope
				If node.IsLocal() Then
					For Each scope In ScopeStack.Take(ArgDepth)
						Yield scope
						' A closed scope is still searched, but it ends the walk.
						If scope.IsClosed Then Exit For
					Next
				End If
			Else
				' Outside argument evaluation the search runs from the first stack entry up to and
				' including the first closed scope, then falls back to global.
				For Each scope In ScopeStack
					Yield scope
					If scope.IsClosed Then Exit For
				Next
				Yield GlobalScope
			End If
		End Function
	End Class
End Namespace
