Namespace Services.Canvas


	''' <summary>
	''' Represents a context with the canvas.
	''' </summary>
	''' <remarks>
	''' Every member of this piece repeats CanvasContext.vb, where it stands.
	''' </remarks>
	Partial Friend NotInheritable Class CanvasContext
	End Class


End Namespace
