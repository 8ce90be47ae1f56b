' Resolves data-tag segments about a plugin named by the path's value. GetPlugin looks the plugin
' up in the plugin registry and throws if the ID is blank or unknown, so GetData always has a
' loaded plugin. Any next key then selects one property, and unknown keys raise an error.
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports Sydatra.Core.Plugins

Namespace Handlers

	Friend NotInheritable Class PluginHandler
		Inherits DataTagHandler(Of PluginHandler)

		Protected Overrides ReadOnly Property Keys() As IEnumerable(Of String)
			Get
				Return {"plugin"}
			End Get
		End Property

		Public Overrides Function GetData(ByVal path As DataTagPath) As Object
			Dim loaded As IPlugin = GetPlugin(path)
			If Not path.HasNext() Then
				Return loaded.Name
			End If

			Select Case path.GetNextKey()
				Case "customid", "cid"
					Return loaded.CustomID
				Case "name"
					Return loaded.Name
				Case "desc"
					Return loaded.Description
				Case "icon"
					Return loaded.Icon
				Case "enabled"
					' Enabled is turned into text through FormatBoolean, with "Yes,No" as the
					' wording passed in.
					Return FormatBoolean(path, loaded.IsEnabled, "Yes,No")
				Case "version"
					Return loaded.Version
				Case Else
					Throw UnknownKey(path)
			End Select
		End Function

		Private Shared Function GetPlugin(ByVal path As DataTagPath) As IPlugin
			If String.IsNullOrWhiteSpace(path.Value) Then
				Throw New DataTagException(DataTagError.MissingObjectID, path.URL, "Plugin ID must be specified!")
			End If
			Dim id As String = path.Value
			' The value is used unchanged as the registry lookup ID, with no numeric parsing.
			Dim loaded As IPlugin = PluginRegistry.GetPlugin(id)
			If loaded Is Nothing Then
				Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Plugin '{0}' not found!", id)
			End If
			Return loaded
		End Function

	End Class

End Namespace
