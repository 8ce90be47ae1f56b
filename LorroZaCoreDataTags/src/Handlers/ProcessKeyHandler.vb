' Resolves data-tag segments about a process key. GetKey picks the key named by the path's value
' or, when no value is given, the key of the current stage of the entity's process. GetData then
' returns its name, or a property selected by the next key, and rejects unknown keys.
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Processes

Namespace Handlers

	Friend NotInheritable Class ProcessKeyHandler
		Inherits DataTagHandler(Of ProcessKeyHandler)

		Protected Overrides ReadOnly Property Keys() As IEnumerable(Of String)
			Get
				Return {"key"}
			End Get
		End Property

		Public Overrides Function GetData(ByVal path As DataTagPath) As Object
			Dim entkey As ProcessKey = GetKey(path)
			If entkey Is Nothing Then Return Nothing

			If Not path.HasNext() Then
				Return entkey.Name
			End If

			Select Case path.GetNextKey()
				Case "id"
					Return entkey.Id
				Case "customid", "cid"
					Return entkey.CustomId
				Case "name"
					Return entkey.Name
				Case "description", "desc"
					Return entkey.Description
				Case "icon"
					Return entkey.Icon
				Case Else
					Throw UnknownKey(path)
			End Select
		End Function

		Private Function GetKey(ByVal path As DataTagPath) As ProcessKey
			' An empty value is not an error, unlike an unknown ID. Without an entity or a process
			' the result is Nothing, and GetData then yields Nothing too.
			If String.IsNullOrWhiteSpace(path.Value) Then
				'no ID - use current key
				If path.Entity Is Nothing Then Return Nothing
				If path.Entity.Process Is Nothing Then Return Nothing
				Return path.Entity.Process.Stage.GetKey()
			End If

			Dim id As Int32 = Nothing
			Dim entkey As ProcessKey = Nothing
			' Numeric values such as "7" load by ID; anything else loads by custom ID.
			If Int32.TryParse(path.Value, id) Then
				entkey = ProcessKey.Load(id)
			Else 'use the custom id
				entkey = ProcessKey.Load(path.Value)
			End If

			If entkey Is Nothing Then
				Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Key '{0}' not found!", path.Value)
			End If

			Return entkey
		End Function

	End Class

End Namespace
