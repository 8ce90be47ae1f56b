' Produces a random integer between a minimum and a maximum, both inclusive. Each bound is a fixed
' node value or a sub-term evaluated on each call. All instances share one Random under a lock,
' because concurrent calls on System.Random can corrupt its state.
Imports Sydatra.Rules.Internals

Namespace Terms
	
	Friend NotInheritable Class RandomTerm
		Inherits IntegerTerm
		
		Private ReadOnly Min As Integer
		Private ReadOnly MinTerm As Term
		Private ReadOnly Max As Integer
		Private ReadOnly MaxTerm As Term
		
		Private Shared ReadOnly Random As New System.Random
		Private Shared ReadOnly [Lock] As New Object
		
		Private Sub New(Node As TreeNode)
			MyBase.New(Node)
			
			Me.Min = Node.GetInteger("min", 0)
			Me.Max = Node.GetInteger("max", Integer.MaxValue)
			Me.MinTerm = Node.GetTerm("min", False)
			Me.MaxTerm = Node.GetTerm("max", False)
			
		End Sub
		
		Public Overrides Function GetInteger(ctx As Context) As Integer?
			
			' A bound term that yields null falls back to the fixed value, which defaults to 0 for
			' the minimum and Int32.MaxValue for the maximum.
			Dim minVal As Integer = If(Me.MinTerm?.GetInteger(ctx), Me.Min)
			Dim maxVal As Integer = If(Me.MaxTerm?.GetInteger(ctx), Me.Max)
			
			' Bounds given in the wrong order are reordered, so min 10 and max 3 draw from 3 to
			' 10.
			If minVal > maxVal Then
				Dim temp As Integer = minVal
				minVal = maxVal
				maxVal = temp
			End If
			
			' Random.Next excludes its upper bound, so adding one makes the maximum reachable; at
			' Int32.MaxValue the increment would overflow, so that value itself is never drawn.
			If maxVal < Int32.MaxValue Then maxVal += 1
			
			SyncLock [Lock]
				Return Random.Next(minVal, maxVal)
			End SyncLock
			
		End Function
		
		Friend NotInheritable Class Factory
			Inherits TermFactory
			
			Friend Sub New()
				MyBase.New("random", 0, 2)
				
				RegisterLocalTerm("min", Nothing)
				RegisterLocalTerm("max", Nothing)
				
			End Sub
			
			Public Overrides Function Create(Node As TreeNode) As Term
				
				Return New RandomTerm(Node)
				
			End Function
			
		End Class
		
	End Class
	
End Namespace
