' Resolves data-tag segments about a process decision named by the path's value. GetDecision loads
' the decision by numeric ID or by custom ID and throws when the value is blank or nothing is
' found. GetData then returns its name, or the property picked by the next key, and rejects
' unknown keys.
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Processes

Namespace Handlers

	Friend NotInheritable Class ProcessDecisionHandler
		Inherits DataTagHandler(Of ProcessDecisionHandler)

		Protected Overrides ReadOnly Property Keys() As IEnumerable(Of String)
			Get
				Return {"decision", "dec"}
			End Get
		End Property

		Public Overrides Function GetData(ByVal path As DataTagPath) As Object
			Dim decision As ProcessDecision = GetDecision(path)
			If decision Is Nothing Then Return Nothing

			If Not path.HasNext() Then
				Return decision.Name
			End If

			Select Case path.GetNextKey()
				Case "id"
					Return decision.Id
				Case "customid", "cid"
					Return decision.CustomId
				Case "name"
					Return decision.Name
				Case "description", "desc"
					Return decision.Description
				Case "icon"
					Return decision.Icon
				Case Else
					Throw UnknownKey(path)
			End Select
		End Function

		Private Function GetDecision(ByVal path As DataTagPath) As ProcessDecision
			If String.IsNullOrWhiteSpace(path.Value) Then
				Throw New DataTagException(DataTagError.MissingObjectID, path.URL, "Decision ID must be specified!")
			End If
			Dim id As Int32 = Nothing
			Dim decision As ProcessDecision = Nothing
			' A value that parses as an integer is treated as a numeric ID, so "42" loads decision
			' 42. A value such as "approve" is looked up as a custom ID instead.
			If Int32.TryParse(path.Value, id) Then
				decision = ProcessDecision.Load(id)
			Else 'use the custom id
				decision = ProcessDecision.Load(path.Value)
			End If
			If decision Is Nothing Then
				Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Decision '{0}' not found!", path.Value)
			End If
			Return decision
		End Function

	End Class

End Namespace
