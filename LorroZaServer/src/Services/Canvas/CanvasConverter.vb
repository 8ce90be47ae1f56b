' Converts canvas documents and elements between core objects and DTOs in both directions through
' AutoMapper's static Mapper. Register must run before any Convert overload, because Mapper.Map
' can only use maps that the added profiles have created.
Imports AutoMapper
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Common
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Services.Canvas.Process
Imports LorroZa.Services.Canvas.Views

Namespace Services.Canvas
	Friend NotInheritable Class CanvasConverter

		''' <summary>
		''' The private constructor stops the class from being instantiated, so callers use only its
		''' shared members.
		''' </summary>
		Private Sub New()
		End Sub

		Public Shared Function Convert(ByVal src As Core.Canvas.DocumentContent) As DocumentDTO
			Return AutoMapper.Mapper.Map(Of Core.Canvas.DocumentContent, DocumentDTO)(src)
		End Function

		Public Shared Function Convert(ByVal src As DocumentDTO) As Core.Canvas.DocumentContent
			Return AutoMapper.Mapper.Map(Of DocumentDTO, Core.Canvas.DocumentContent)(src)
		End Function

		''' <summary>
		''' Maps by the declared Element and ElementDTO types; derived element types are handled by
		''' the IncludeBase maps in CanvasProfile.
		''' </summary>
		Public Shared Function Convert(ByVal src As Core.Canvas.Element) As ElementDTO
			Return AutoMapper.Mapper.Map(Of Core.Canvas.Element, ElementDTO)(src)
		End Function

		Public Shared Function Convert(ByVal src As ElementDTO) As Core.Canvas.Element
			Return AutoMapper.Mapper.Map(Of ElementDTO, Core.Canvas.Element)(src)
		End Function

		Friend Shared Sub Register()
			'Mapping Document
			Mapper.AddProfile(New CanvasProfile())

			'Mapping Charts
			Mapper.AddProfile(New ChartProfile())
		End Sub

	End Class
End Namespace
