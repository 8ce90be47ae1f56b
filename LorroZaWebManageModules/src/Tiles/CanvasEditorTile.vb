' Canvas tile with an icon, a label and one client script but no description; EnsureList puts it
' in no group, so grouped tile lists never include it.
Namespace Tiles
	Public Class CanvasEditorTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize()
			MyBase.Icon = "folders.png"
			MyBase.Label = "Canvas"
		End Sub

		Protected Overrides Sub RegisterScripts()
			MyBase.ModuleScripts.Add("canvas-editor", "PDJS.Manage.Canvas.CanvasModule")
		End Sub

		#End Region

		#Region " Constructors "

		#End Region

	End Class
End Namespace
