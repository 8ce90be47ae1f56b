' Defines a reference column to entity rows, keyed to [Entity].[EntityId] through a foreign key
' named from Id, for example [FK_Col_42_Entity]. IsValid checks an entity type against the types
' allowed by the first anchor of the column's View.
Imports System.Collections.Generic
Imports System.Linq

Imports Sydatra.Data.Audit

Namespace Extensions

	<Auditable("AuditExtensionColumn")> _
	Public Class EntityColumn
		Inherits ReferenceColumn

		<Auditable()> _
		Public Overrides ReadOnly Property ColumnClass As String
			Get
				Return "EntityColumn"
			End Get
		End Property

		Protected Friend Overrides ReadOnly Property FK_TableName As String
			Get
				Return "[Entity]"
			End Get
		End Property

		Protected Friend Overrides ReadOnly Property FK_ColumnName As String
			Get
				Return "[EntityId]"
			End Get
		End Property

		Protected Friend Overrides ReadOnly Property FK_ConstraintName As String
			Get
				Return String.Format("[FK_Col_{0}_Entity]", Id)
			End Get
		End Property

		Protected Sub New()
		End Sub

		Friend Sub New(ByVal columnType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
			MyBase.New(columnType, name, desc)
		End Sub

		Public Overridable Function GetEntityTypeIDs() As HashSet(Of Integer)
			Dim entTypeIDs As New HashSet(Of Integer)
			Dim anchor = View.Bounds.Anchor

			' A Nothing anchor makes this test Nothing, which If reads as false, so the set stays
			' empty. Only the first anchor's types are collected.
			If anchor?.Count > 0 Then
				For Each anchorNode In anchor(0).Types
					entTypeIDs.Add(anchorNode)
				Next
			End If

			Return entTypeIDs
		End Function

		Public Overridable Function IsValid(ByVal entTypeID As Integer) As Boolean
			Dim [set] = GetEntityTypeIDs()
			' An empty set means no restriction. With types {3, 7}, IsValid(7) is True and
			' IsValid(5) is False, but with no types every value is accepted.
			If [set].Count = 0 Then
				Return True
			Else
				Return [set].Contains(entTypeID)
			End If
		End Function

	End Class

End Namespace
