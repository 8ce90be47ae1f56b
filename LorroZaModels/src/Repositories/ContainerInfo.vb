' Gathers, for one file, the file itself, its parent entity and its folder, all read once when
' constructed.
Imports LorroZa.Core

Namespace Repositories
	Public Class ContainerInfo
		Sub New(ByVal file As File)
			Me.File = file
			Me.Entity = file.GetParent
			Me.Folder = file.Folder
		End Sub

		Public Property File As File
		Public Property Entity As EntityBase
		Public Property Folder As Core.Explorer.ExplorerFolder
	End Class
End Namespace
