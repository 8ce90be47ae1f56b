Imports Sydatra.Data
Imports J4L = Sydatra.Server.Services
Imports J4S = Sydatra.Services
Imports J4D = Sydatra.Data
Imports Core = LorroZa.Core
Imports Svc = LorroZa.Services.Extensions

Namespace Services.Extensions
' ##########################################################################################################################
Friend NotInheritable Class ExtensionService
	Inherits J4L.ServiceHost(Of Svc.IExtensionService, ExtensionService)
	Implements Svc.IExtensionService

	''' <summary>
	''' Adds a data extension.
	''' </summary>
	''' <param name="src">The source data.</param>
	<J4L.ServiceOperation()>
	Friend Function AddExtension(src As Svc.ExtensionDTO) As J4S.ServiceResponse(Of Integer?) Implements Svc.IExtensionService.AddExtension
		' Validation runs before any commit or session, so rejected input touches nothing.
		Validate(src)

		Try
			' This method opens its own session and transactions because it is marked
			' ServiceOperation, not SessionOperation, so Commit runs before the new CoreSession is
			' created.
			CoreTransaction.Commit()
			Using cs = New CoreSession()
				Dim ext = New Core.Extensions.Extension(src.Name, src.Description)
				Using tx = New CoreTransaction()
					ext.IsList = src.IsListData
					' A False result is reported as a duplicate custom ID (error 1), and Persist
					' is never reached.
					If (ext.SetCustomId(src.CustomID, True) = False) Then
						Throw New J4L.ServiceException(Svc.IExtensionService.Error.DuplicateCustomID, My.Resources.EXT_DUPLICATE_CUSTOM_ID)
					End If
					ext.SetTableName(src.DatabaseName)
					ext.Persist()
				End Using
				' The view is built in a second transaction, after Persist has run, so that it
				' uses the extension's Id.
				Using tx = New CoreTransaction()
					Core.Extensions.ExtensionSQL.UpdateView(ext.Id)
				End Using
				Return New J4S.ServiceResponse(Of Integer?)(ext.Id)
			End Using
		Catch ex As J4D.DatabaseException When ex.Code = 5
			Throw New J4L.ServiceException(Svc.IExtensionService.Error.DuplicateDatabaseName, My.Resources.EXT_DUPLICATE_DATABASE_NAME)
		End Try
	End Function

	''' <summary>
	''' Deletes a data extension.
	''' </summary>
	''' <param name="extID">The data extension ID.</param>
	''' <param name="confirmed">Confirmation that the data extension may be deleted even though it contains data.</param>
	<J4L.SessionOperation(CommitOnEntry:=True)>
	Friend Function DeleteExtension(extID As Integer, confirmed As Boolean) As J4S.ServiceResponse Implements Svc.IExtensionService.DeleteExtension
		Dim ext = GetExtension(extID)
		' Without confirmation, either live data or audit data blocks deletion. With confirmation,
		' neither is checked.
		If (confirmed = False) Then
			If (Core.Extensions.ExtensionUsage.HasData(ext) OrElse
			 Core.Extensions.ExtensionUsage.HasAuditData(ext)) Then
				Throw New J4L.ServiceException(Svc.IExtensionService.Error.ExtensionHasData, My.Resources.EXT_HAS_DATA)
			End If
		End If
		' Caches and the view go first, while the loaded extension can still supply its view name.
		ClearCaches(ext.Id)
		Core.Extensions.ExtensionSQL.DropView(ext.GetViewName())
		ext.Delete()
		Return J4S.ServiceResponse.OK
	End Function

	''' <summary>
	''' Loads a data extension and returns the DTO.
	''' </summary>
	''' <param name="extID">The data extension ID.</param>
	<J4L.SessionOperation>
	Friend Function LoadExtension(extID As Integer) As J4S.ServiceResponse(Of Svc.ExtensionDTO) Implements Svc.IExtensionService.LoadExtension
		Dim resp = Convert(GetExtension(extID))
		Return New J4S.ServiceResponse(Of Svc.ExtensionDTO)(resp)
	End Function

	''' <summary>
	''' Saves a data extension.
	''' </summary>
	''' <param name="src">The source data.</param>
	<J4L.ServiceOperation()>
	Friend Function SaveExtension(src As Svc.ExtensionDTO) As J4S.ServiceResponse Implements Svc.IExtensionService.SaveExtension
		Validate(src)

		Try
			CoreTransaction.Commit()
			Using cs = New CoreSession()

				Dim nameChanged = False
				Dim viewName As String = Nothing
				Using tx = New CoreTransaction()
				Try
					' src.ID must have a value. If it is Nothing, .Value throws before any lookup.
					Dim ext = GetExtension(src.ID.Value)
					ext.Name = src.Name
					ext.Description = src.Description
					If (ext.SetCustomId(src.CustomID, True) = False) Then
						Throw New J4L.ServiceException(Svc.IExtensionService.Error.DuplicateCustomID, My.Resources.EXT_DUPLICATE_CUSTOM_ID)
					End If
					' The view name is read before SetTableName, so the drop below removes the
					' view as it was named before the rename.
					viewName = ext.GetViewName()
					nameChanged = ext.SetTableName(src.DatabaseName)
				Catch
					' A refused save stores nothing: under Mono the transaction's Dispose would commit it.
					CoreTransaction.Rollback()
					Throw
				End Try
				End Using

				' The view is rebuilt only when SetTableName reports a change. Name, description
				' or custom ID edits leave it as it is.
				If (nameChanged = True) Then
					Using tx = New CoreTransaction()
						ClearCaches(src.ID.Value)
						Core.Extensions.ExtensionSQL.DropView(viewName)
						Core.Extensions.ExtensionSQL.UpdateView(src.ID.Value)
					End Using
				End If
			End Using

			Return J4S.ServiceResponse.OK
		Catch ex As J4D.DatabaseException When ex.Code = 5
			Throw New J4L.ServiceException(Svc.IExtensionService.Error.DuplicateDatabaseName, My.Resources.EXT_DUPLICATE_DATABASE_NAME)
		End Try
	End Function

	''' <summary>
	''' Returns a data object containing statistics for a particular extension.
	''' </summary>
	''' <param name="extID">The data extension ID.</param>
	<J4L.SessionOperation>
	Friend Function GetExtensionStatistics(extID As Integer) As J4S.ServiceResponse(Of Svc.ExtensionStatistics) Implements Svc.IExtensionService.GetExtensionStatistics
		Dim resp = Convert(Core.Extensions.ExtensionUsage.GetDataUsage(GetExtension(extID)))
		Return New J4S.ServiceResponse(Of Svc.ExtensionStatistics)(resp)
	End Function

	''' <summary>
	''' Lists all data extensions.
	''' </summary>
	<J4L.SessionOperation>
	Friend Function ListDataExtensions() As J4S.ServiceResponse(Of Svc.ExtensionCollection) Implements Svc.IExtensionService.ListDataExtensions

		Dim collection = New Svc.ExtensionCollection()
		For Each ext In Core.Extensions.Extension.List(True)
			collection.Add(Convert(ext))
		Next
		Return New J4S.ServiceResponse(Of Svc.ExtensionCollection)(collection)
	End Function

	' ############################################################# PRIVATE ####################################################
	''' <summary>
	''' Clear caches after various operations.
	''' </summary>
	''' <param name="extID">The data extension ID.</param>
	Private Shared Sub ClearCaches(extID As Integer)
		Core.Extensions.Cache.TableCache.Instance.Clear(extID)
		Core.Queries.PaletteCache.Instance.Clear(Core.Extensions.SearchGroup.ListByExtID(extID))
	End Sub

	''' <summary>
	''' Converts a data extension to its data transport object.
	''' </summary>
	''' <param name="src">The core object.</param>
	Private Shared Function Convert(src As Core.Extensions.Extension) As Svc.ExtensionDTO
		Return New Svc.ExtensionDTO() With {
			.ID = src.Id,
			.Name = src.Name,
			.Description = src.Description,
			.CustomID = src.CustomId,
			.DatabaseName = src.TableName,
			.IsListData = src.IsList
		}
	End Function

	''' <summary>
	''' Converts a data extension's statistics to its data transport object.
	''' </summary>
	''' <param name="src">The core object.</param>
	Private Shared Function Convert(src As IEnumerable(Of Core.Extensions.DataUsage)) As Svc.ExtensionStatistics
		Dim resp = New Svc.ExtensionStatistics()
		For Each row In src
			Dim stat = New Svc.ColumnStatistics() With {
				.Name = row.ColumnName,
				.RowCount = row.DataCount,
				.RowCountAudit = row.AuditCount
			}
			resp.Add(stat)
		Next
		Return resp
	End Function

	''' <summary>
	''' Gets a data extension by validating and loading it.
	''' </summary>
	''' <param name="extID">The data extension ID.</param>
	Private Shared Function GetExtension(extID As Integer) As Core.Extensions.Extension
		' An unknown ID is reported as error 4 rather than as a null result.
		Dim ext = Core.Extensions.Extension.Load(extID)
		If (ext Is Nothing) Then
			Throw New J4L.ServiceException(Svc.IExtensionService.Error.ExtensionNotFound, My.Resources.EXT_NOT_FOUND)
		End If
		Return ext
	End Function

	''' <summary>
	''' Validates a data extension DTO and throws a service exception for any invalid data.
	''' </summary>
	''' <param name="ext">The data extension data.</param>
	Private Shared Sub Validate(ext As Svc.ExtensionDTO)

		' NAME (REQUIRED, MAX 50 CHARS)
		If (String.IsNullOrWhiteSpace(ext.Name) = True) Then
			' A name that is only whitespace counts as missing.
			Throw New J4L.ServiceException(Svc.IExtensionService.Error.NameRequired, My.Resources.EXT_NAME_REQUIRED)
		ElseIf (ext.Name.Length > 50) Then
			Throw New J4L.ServiceException(Svc.IExtensionService.Error.InvalidName, "Name must be 50 characters or less.")
		End If

		' DESCRIPTION (MAX 1000 CHARS)
		If (String.IsNullOrWhiteSpace(ext.Description) = False) Then
			' A blank description skips the length check.
			If (ext.Description.Length > 1000) Then
				Throw New J4L.ServiceException(Svc.IExtensionService.Error.InvalidDescription, "Description must be 1000 characters or less.")
			End If
		End If

		' CUSTOM ID (OPTIONAL, MAX 50 CHARS)
		If (String.IsNullOrWhiteSpace(ext.CustomID) = False) Then
			' The length is checked before the pattern, and both failures share error 5.
			If (ext.CustomID.Length > 50) Then
				Throw New J4L.ServiceException(Svc.IExtensionService.Error.InvalidCustomID, "Custom ID must be 50 characters or less.")
			ElseIf (Not Sydatra.Core.Internals.Pattern.CustomID.IsMatch(ext.CustomID)) Then
				Throw New J4L.ServiceException(Svc.IExtensionService.Error.InvalidCustomID, Sydatra.Core.Internals.Pattern.CustomID.GetMessage("Custom ID"))
			End If
		End If

		' DATABASE NAME (OPTIONAL, MAX 128 CHARS)
		If (String.IsNullOrWhiteSpace(ext.DatabaseName) = False) Then
			' The length is checked before the pattern, and both failures share error 6.
			If (ext.DatabaseName.Length > 128) Then
				Throw New J4L.ServiceException(Svc.IExtensionService.Error.InvalidDatabaseName, "Database Name must be 128 characters or less.")
			ElseIf (Sydatra.Core.Internals.Pattern.SQLObjectName.IsMatch(ext.DatabaseName) = False) Then
				Throw New J4L.ServiceException(Svc.IExtensionService.Error.InvalidDatabaseName, Sydatra.Core.Internals.Pattern.SQLObjectName.GetMessage("Database Name"))
			End If
		End If

	End Sub
End Class

End Namespace
