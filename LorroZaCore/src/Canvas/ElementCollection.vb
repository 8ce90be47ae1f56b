' Holds a canvas's child elements and passes each lifecycle call to every child: cache clearing,
' loading, saving, dynamic updates and hashing. IsAllowed and SaveDesign visit all children and
' return false if any child fails. NewIDs gives every child a new GUID and hands group children
' the old-to-new map.
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
Imports Sydatra.Core.Security

Imports LorroZa.Services.Canvas

Namespace Canvas

	<CollectionDataContract([Namespace]:="http://schemas.example/v6.0.0/canvas")>
	Public NotInheritable Class ElementCollection
		Inherits CollectionBase(Of Element)

		Friend Sub New()
			MyBase.New()
		End Sub

		Friend Sub ClearCache(ctx As ICanvasContext)
			' Ensures that we don't hold on to memory longer than we need to.
			For Each Child As Element In Me
				Child.ClearCache(ctx)
			Next
		End Sub

		''' <summary>
		''' Keeps asking after a refusal; an empty collection is allowed.
		''' </summary>
		Friend Function IsAllowed(type As CanvasType) As Boolean
			Dim Allowed As Boolean = True

			For Each Child As Element In Me
				If Child.IsAllowed(type) = False Then
					Allowed = False
				End If
			Next

			Return Allowed
		End Function

		Friend Sub LoadActual(ctx As ICanvasContext)
			For Each Child As Element In Me
				Child.LoadActual(ctx)
			Next
		End Sub

		Friend Sub LoadDesign()
			For Each Child As Element In Me
				Child.LoadDesign()
			Next
		End Sub

		Public Function SaveDesign() As Boolean
			Dim Success As Boolean = True

			For Each Child As Element In Me
				If Child.SaveDesign() = False Then
					Success = False
				End If
			Next

			Return Success
		End Function

		Friend Function NewIDs() As Dictionary(Of String, String)
			' The snapshot is needed because Clear empties the list before the children are
			' re-added, in the same order, under new GUIDs.
			Dim Current As New List(Of Element)(Me)
			Dim Map As New Dictionary(Of String, String)

			Clear()

			For Each Child As Element In Current
				Dim OldID As String = Child.ID.ToString

				Child.ID = Guid.NewGuid

				Map(OldID) = Child.ID.ToString
				Add(Child)
			Next

			' Groups run only after the map is complete, so they can translate any sibling's old
			' ID.
			For Each Child As GroupElement In Me.OfType(Of GroupElement)
				Child.UpdateIDs(Map)
			Next

			Return Map
		End Function

		Friend Sub UpdateDynamics(cvars As CanvasVariableMap)
			For Each Child As Element In Me
				Child.UpdateDynamics(cvars)
			Next
		End Sub

		''' <summary>
		''' Children feed the hash in collection order, so reordering changes the digest.
		''' </summary>
		Friend Sub HashDesign(ihash As IncrementalHash)
			For Each Child As Element In Me
				Child.HashDesign(ihash)
			Next
		End Sub

		Friend Sub HashDynamic(ihash As IncrementalHash)
			For Each Child As Element In Me
				Child.HashDynamic(ihash)
			Next
		End Sub

	End Class

End Namespace
