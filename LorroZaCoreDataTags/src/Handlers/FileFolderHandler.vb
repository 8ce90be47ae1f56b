' Resolves data-tag segments about the folder that holds a file entity. It reads the File from the
' path's entity, then either returns the folder name or uses one more key to pick a single folder
' property, throwing on unknown keys.
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Explorer

Namespace Handlers

	Friend NotInheritable Class FileFolderHandler
		Inherits DataTagHandler(Of FileFolderHandler)

		Protected Overrides ReadOnly Property Keys() As IEnumerable(Of String)
			Get
				Return {"folder"}
			End Get
		End Property

		Public Overrides Function GetData(ByVal path As DataTagPath) As Object
			Dim file As Files.File = TryCast(path.Entity, Files.File)
			' Entities that are not files yield Nothing rather than an error.
			If file Is Nothing Then Return Nothing

			Dim folder As ExplorerFolder = file.Folder
			If Not path.HasNext() Then
				Return folder.Name
			End If

			path = path.GetNext()

			Select Case path.Key
				Case "id"
					Return folder.Id
				Case "customid", "cid"
					Return folder.CustomID
				Case "icon"
					Return folder.Icon
				Case "name"
					Return folder.Name
				Case "desc"
					Return folder.Description
				Case "path"
					Return folder.GetVirtualPath()
				Case Else
					Throw UnknownKey(path)
			End Select
		End Function

	End Class

End Namespace
