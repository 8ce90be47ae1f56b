Namespace Services.Canvas
	Partial Friend NotInheritable Class CanvasContext

		Friend Sub New()
		End Sub

	End Class
End Namespace
