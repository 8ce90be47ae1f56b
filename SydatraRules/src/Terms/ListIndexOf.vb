' Finds the position of an item in a list held by the evaluation context. The list is named either
' by a fixed id or by an id term evaluated on each call. The item is the sub-term that follows
' that optional id term.
Imports Sydatra.Rules.Internals

Namespace Terms
	
	Friend NotInheritable Class ListIndexOf
		Inherits IntegerTerm
		
		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term
		Private ReadOnly ItemTerm As Term
		Private ReadOnly Last As Boolean
		
		Private Sub New(ByVal Node As TreeNode)
			MyBase.New(Node)
			
			' i counts the sub-terms taken by the id, so ItemTerm is sub-term 0 without an id term
			' and sub-term 1 with one.
			Dim i As Integer = 0
			
			Me.IDTerm = Node.GetTerm("id", False)
			If Me.IDTerm Is Nothing Then
				Me.ID = Node.GetID
			Else
				i += 1
			End If
			
			If Node.SubTerms.Count > i Then
				Me.ItemTerm = Node.SubTerms.Item(i)
			Else
				Throw New RuleException(Node, "({0}) must contain 2 sub-terms.", Node.Keyword)
			End If
			
			' When the "last" flag is absent, False is passed on to IndexOf.
			Me.Last = Node.GetBoolean("last", False)
			
		End Sub
		
		Public Overrides Function GetInteger(ctx As Context) As Integer?
			
			Dim list As IListTerm = ctx.Lists.GetList(Me.Node, Me.ID, Me.IDTerm)
			
			Return list.IndexOf(ctx, Me.ItemTerm, Me.Last)
			
		End Function
		
		Friend NotInheritable Class Factory
			Inherits TermFactory
			
			Friend Sub New()
				MyBase.New("list-index-of", 1, 2)
				
				RegisterStringTerm("id", 0, 0)
				
			End Sub
			
			Public Overrides Function Create(Node As TreeNode) As Term
				
				Return New ListIndexOf(Node)
				
			End Function
			
		End Class
		
	End Class
	
End Namespace
