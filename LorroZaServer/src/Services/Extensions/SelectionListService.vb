' Creates, edits, lists, loads and deletes selection lists by mapping between SelectionListDTO and
' the SelectionList entity. AddList and SaveList first check the DTO with Validate. Lookups by ID
' go through GetList, which turns a missing record into a not-found error. The Convert overloads
' map the data-type enums and build DTOs from entities. Decimal lists use a fixed size of 28, and
' every other type uses zero for both size and decimal places.
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core
Imports LorroZa.Core.Extensions
Imports LorroZa.Services
Imports LorroZa.Services.Extensions

Namespace Services.Extensions

	Friend NotInheritable Class SelectionListService
		Inherits ServiceHost(Of LorroZa.Services.Extensions.ISelectionListService, LorroZa.Server.Services.Extensions.SelectionListService)
		Implements LorroZa.Services.Extensions.ISelectionListService

		Public Sub New()
			MyBase.New()
		End Sub

		<SessionOperation(CommitOnEntry:=True)>
		Friend Function AddList(src As SelectionListDTO) As ServiceResponse(Of Int32?) Implements ISelectionListService.AddList

			Validate(src)

			Dim type As SelectionListDataType = Convert(src.DataType)
			Dim list As SelectionList = New SelectionList(type, src.Name, src.Description)
			Dim size As Integer = 0
			Dim decPlaces As Integer = 0
			' Decimal places are clamped to 0..28. For example, 30 becomes 28, -2 becomes 0, and
			' Nothing becomes 0.
			If (src.DataType = ListDataType.Decimal) Then
				size = 28
				Dim decimals As Integer? = src.DecimalPlaces
				decPlaces = decimals.GetValueOrDefault
				If (decPlaces < 0) Then
					decPlaces = 0
				ElseIf (decPlaces > size) Then
					decPlaces = size
				End If
			End If
			' Alter receives the list's own data type, so this call only applies the size and
			' scale to the new entity.
			list.Alter(list.DataType, size, decPlaces)

			' SetCustomId returns False for a non-unique ID. Throwing here means Persist is never
			' reached with a duplicate.
			If (Not list.SetCustomId(src.CustomID, True)) Then
				Throw New ServiceException(ServiceException.ExceptionReason.PropertyValueNotUnique, My.Resources.Resources.LIST_CUSTOM_ID_NOT_UNIQUE, src.CustomID)
			End If

			list.Persist()
			Return New ServiceResponse(Of Int32?)(list.Id)

		End Function

		<ServiceOperation>
		Friend Function DeleteList(listID As Int32) As ServiceResponse Implements ISelectionListService.DeleteList

			' Pending work is committed before a separate DataSession is opened for the delete.
			CoreTransaction.Commit()

			Try
				Using session = New DataSession()

					Dim selectionList As SelectionList = GetList(listID)
					' A list reporting InUse is refused with an association error.
					' GetListReferences shows what uses it.
					If (selectionList.InUse) Then
						Throw New ServiceException(ServiceException.ExceptionReason.AssociationExists, My.Resources.Resources.LIST_IN_USE)
					Else
						selectionList.Delete()
					End If

				End Using
			Catch ex As Exception
				' Every failure inside the session reaches the caller as it was thrown: a missing
				' list as not found, a list in use as in use, and any other as its own error.
				Throw
			End Try

			Return ServiceResponse.OK

		End Function

		<SessionOperation>
		Friend Function GetListReferences(listID As Int32) As ServiceResponse(Of ListReferences) Implements ISelectionListService.GetListReferences

			Dim list = GetList(listID)

			Dim retVal As ListReferences = New ListReferences
			' Each InUseList item becomes one reference, pairing its own name as Column with its
			' Extension's name.
			For Each ext In list.InUseList
				Dim reference As ListReference = New ListReference With {
					.Column = ext.Name,
					.Extension = ext.Extension.Name
				}
				retVal.Add(reference)
			Next

			Return New ServiceResponse(Of ListReferences)(retVal)

		End Function

		<SessionOperation>
		Function GetLists() As ServiceResponse(Of SelectionListCollection) Implements ISelectionListService.GetLists

			Dim retVal As SelectionListCollection = New SelectionListCollection
			For Each list In SelectionList.List
				retVal.Add(Convert(list))
			Next

			Return New ServiceResponse(Of SelectionListCollection)(retVal)

		End Function

		<SessionOperation>
		Friend Function LoadList(listID As Int32) As ServiceResponse(Of SelectionListDTO) Implements ISelectionListService.LoadList

			Return New ServiceResponse(Of SelectionListDTO)(Convert(GetList(listID)))

		End Function

		<SessionOperation(CommitOnEntry:=True)>
		Friend Function SaveList(src As SelectionListDTO) As ServiceResponse Implements ISelectionListService.SaveList

			Validate(src)

			' src.ID.Value throws when ID is Nothing, so SaveList needs the ID of an existing
			' list.
			Dim list As SelectionList = GetList(src.ID.Value)

			list.Name = src.Name
			list.Description = src.Description

			If (Not list.SetCustomId(src.CustomID, True)) Then
				Throw New ServiceException(ServiceException.ExceptionReason.PropertyValueNotUnique, My.Resources.Resources.LIST_CUSTOM_ID_NOT_UNIQUE, src.CustomID)
			End If

			Dim type As SelectionListDataType = Convert(src.DataType)
			Dim size As Integer = 0
			Dim decPlaces As Integer = 0
			' Unlike AddList, decimal places are not clamped here and go to IsAlterableTo
			' unchanged. A value of 30 is checked as 30.
			If (src.DataType = ListDataType.Decimal) Then
				size = 28
				Dim decimals As Integer? = src.DecimalPlaces
				decPlaces = decimals.GetValueOrDefault
			End If
			' Name, description and custom ID are already assigned on the entity when this check
			' can throw.
			If (Not list.IsAlterableTo(type, size, decPlaces)) Then
				Throw New ServiceException(ServiceException.ExceptionReason.ValidationError, My.Resources.Resources.LIST_NOT_ALTERABLE, src.DataType.ToString)
			Else
				list.Alter(type, size, decPlaces)
			End If

			Return ServiceResponse.OK

		End Function

		''' <summary>
		''' Both enum conversions cast by underlying value, so the two enums rely on matching
		''' numeric values.
		''' </summary>
		Private Shared Function Convert(src As ListDataType) As SelectionListDataType
			Return CType(src, SelectionListDataType)
		End Function

		Private Shared Function Convert(src As SelectionListDataType) As ListDataType
			Return CType(src, ListDataType)
		End Function

		Private Shared Function Convert(src As SelectionList) As SelectionListDTO

			Dim retVal As SelectionListDTO = New SelectionListDTO() With {
				.ID = src.Id,
				.CustomID = src.CustomId,
				.Name = src.Name,
				.Description = src.Description,
				.DataType = Convert(src.DataType)
			}

			' DecimalPlaces is filled from DataScale only for decimal lists. Other types leave it
			' unset.
			If (src.DataType = SelectionListDataType.Decimal) Then
				retVal.DecimalPlaces = src.DataScale
			End If

			Return retVal

		End Function

		Private Shared Function GetList(listID As Integer) As SelectionList

			' A Nothing from Load becomes a RecordDoesNotExist error, so callers never receive a
			' null list.
			Dim list As SelectionList = SelectionList.Load(listID)

			If (list Is Nothing) Then
				Throw New ServiceException(ServiceException.ExceptionReason.RecordDoesNotExist, My.Resources.Resources.LIST_NOT_FOUND)
			End If

			Return list

		End Function

		Private Shared Sub Validate(list As SelectionListDTO)

			' A null or whitespace name fails before its length is checked. A 51-character name
			' fails the length check.
			If (String.IsNullOrWhiteSpace(list.Name)) Then
				Throw New ServiceException(ServiceException.ExceptionReason.PropertyValueRequired, My.Resources.Resources.LIST_NAME_REQUIRED)
			ElseIf (list.Name.Length > 50) Then
				Throw New ServiceException(ServiceException.ExceptionReason.PropertyValueTooLong, "Name must be 50 characters or less.")
			End If

			' A null or whitespace-only description skips the length check. Only text longer than
			' 1000 characters is rejected.
			If (Not String.IsNullOrWhiteSpace(list.Description) AndAlso list.Description.Length > 1000) Then
				Throw New ServiceException(ServiceException.ExceptionReason.DescriptionTooLong, "Description must be 1000 characters or less.")
			End If

			' Custom ID is optional. When it is given, length is checked first, then
			' Pattern.CustomID, whose message names the field.
			If (Not String.IsNullOrWhiteSpace(list.CustomID)) Then
				If (list.CustomID.Length > 50) Then
					Throw New ServiceException(ServiceException.ExceptionReason.PropertyValueOutOfRange, "Custom ID must be 50 characters or less.")
				ElseIf (Not Pattern.CustomID.IsMatch(list.CustomID)) Then
					Throw New ServiceException(ServiceException.ExceptionReason.PropertyValueOutOfRange, Pattern.CustomID.GetMessage("Custom ID"))
				End If
			End If

		End Sub

	End Class

End Namespace
