' Exposes service operations to add, edit, delete and inspect the columns of extensions, and
' converts between ExtensionColumn entities and the ColumnDTO shape sent to clients. Each write
' follows the same pattern. It validates the DTO and opens a CoreSession, then makes the entity
' changes in a first CoreTransaction that rolls back on any error. A second transaction then
' rebuilds the extension's database view and clears the table and palette caches. Database errors
' with known codes and failed lookups become ServiceExceptions with specific statuses, while
' anything else is logged and reported as an unexpected error. Column types and built-in view IDs
' are loaded once into shared, lock-guarded fields.
Imports System.Reflection
Imports System.Transactions
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports PostSharp.Aspects
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Queries
Imports LorroZa.Server.My.Resources
Imports LorroZa.Services
Imports LorroZa.Services.Extensions

Namespace Services.Extensions

	Friend NotInheritable Class ColumnService : Inherits ServiceHost(Of IColumnService, ColumnService) : Implements IColumnService

		''' <summary>
		''' Upper bound per extension, checked before the new column is added: an extension holding
		''' 249 columns accepts one more, and one holding 250 is refused.
		''' </summary>
		Private Const MAX_COLUMNS As Integer = 250

		' Column Types
		Private Shared ReadOnly ColTypes As New ColumnTypeCollection

		' Built-In View IDs
		Private Shared ReadOnly ViewIDs As New Dictionary(Of String, Integer?)

#Region " Public Methods "

		<ServiceOperation()>
		Friend Function AddColumn(src As ColumnDTO) As ServiceResponse(Of Integer?) Implements IColumnService.AddColumn

			' Validate the column
			Validate(src)
			' Validation runs before any session is opened, so a bad DTO fails without touching
			' the database.
			CoreTransaction.Commit()

			' Add the column
			Try
				Using session As New CoreSession
					' Declared outside the first transaction so the view update and the returned
					' ID can use the column after that transaction ends.
					Dim col As ExtensionColumn
					Using tx As New CoreTransaction
					Try

						' Load and check the extension and columns
						Dim ext As LorroZa.Core.Extensions.Extension = GetExtension(src.ExtensionID.Value)
						If ext.Columns.Count >= MAX_COLUMNS Then
							Throw New ServiceException(ServiceStatus.TooManyColumns, My.Resources.EXT_TOO_MANY_COLUMNS, MAX_COLUMNS)
						End If

						' Create the column
						col = GetColumnType(src.TypeID).CreateColumn(src.Name, src.Description)
						col.Tooltip = src.Tooltip
						col.IsReadOnly = src.IsReadOnly
						' The column must be added to the extension before SetCustomId, so the
						' duplicate check sees it in its extension.
						col.SetColumnName(src.DatabaseName)
						ext.Columns.Add(col)

						' Set the custom ID and properties
						If col.SetCustomId(src.CustomID, True) = False Then
							Throw New ServiceException(ServiceStatus.DuplicateCustomID, My.Resources.EXT_COL_DUPLICATE_CUSTOM_ID)
						End If
						Dim dropdownChanged As Boolean = False
						' The dropdown flag is an output of SetProperties; adding a column ignores
						' it, unlike SaveColumn.
						ColumnExtensions.SetProperties(col, src.Properties, True, dropdownChanged)

						' Set column unique setting, if needed
						If col.IsUniqueAllowed Then col.SetUnique(src.IsUnique)

					Catch
						' A refused save stores nothing: under Mono the transaction's Dispose would commit it.
						CoreTransaction.Rollback()
						Throw
					End Try
					End Using

					' Update view and clear caches
					Using tx As New CoreTransaction
						' The view is rebuilt in its own transaction, after the column's
						' transaction has ended.
						ExtensionSQL.UpdateView(col.Extension.Id)
						Cache.TableCache.Instance.Clear(col.Extension.Id)
					End Using

					Return New ServiceResponse(Of Integer?)(col.Id)

				End Using

			Catch ex As DatabaseException When ex.Code = 5
				' Catch order matters here. The code-filtered DatabaseException clauses come
				' first, then ServiceExceptions pass through unchanged, and only the remaining
				' exceptions are logged. Code 5 is reported as a duplicate database name.
				Throw New ServiceException(ServiceStatus.DuplicateDatabaseName, My.Resources.EXT_COL_DUPLICATE_DATABASE_NAME)

			Catch ex As DatabaseException When ex.Code = 4
				' Code 4 is reported as a failed unique constraint, for example when existing rows
				' already repeat a value.
				Throw New ServiceException(ServiceStatus.ColumnNotUnique, "The column cannot be unique.")

			Catch ex As ServiceException
				Throw

			Catch ex As Exception
				Log.Error("Failed to add column!", ex)
				Throw New ServiceException(ServiceStatus.UnexpectedError, ex.Message)

			End Try

		End Function

		<ServiceOperation()>
		Friend Function DeleteColumns(req As DeleteColumnsRequest) As ServiceResponse Implements IColumnService.DeleteColumns

			' An empty ID list is a no-op and never opens a session.
			If req.ColumnIDs.Any() = False Then Return ServiceResponse.OK

			' Delete the columns
			CoreTransaction.Commit()
			Using session As New CoreSession
				Dim colIDs As New HashSet(Of Integer)
				Dim extIDs As New HashSet(Of Integer)
				Using tx As New CoreTransaction

					' Load the columns (and their extensions)
					Dim Columns As New List(Of ExtensionColumn)
					Dim columnsWithData As New List(Of ExtensionColumn)
					' IDs that load nothing are skipped silently. The hash sets keep each column
					' and extension ID once, even if the request repeats it.
					For Each colID As Integer In req.ColumnIDs
						Dim col As ExtensionColumn = ExtensionColumn.Load(colID)
						If col IsNot Nothing Then
							Columns.Add(col)
							colIDs.Add(col.Id)
							extIDs.Add(col.Extension.Id)
							If ExtensionColumnUsage.HasData(col) OrElse ExtensionColumnUsage.HasAuditData(col) Then
								columnsWithData.Add(col)
							End If
						End If
					Next

					' Check for needed confirmation
					If columnsWithData.Count > 0 Then
						Const sep As String = "|"
						' The token is the hash of the IDs of columns holding data or audit data,
						' sorted and joined, so columns 7 and 3 give the hash of "3|7" whatever
						' their order in the request. The client must send this value back as
						' Confirmation to go ahead.
						Dim confirmation As Integer = String.Join(sep, (From col In columnsWithData Order By col.Id Select col.Id)).GetHashCode
						If Not (req.Confirmation.HasValue AndAlso req.Confirmation.Value = confirmation) Then
							' The thrown exception carries the token and the column names, so the
							' client can ask the user and retry with the token.
							Dim names As String() = (From col In columnsWithData Select col.Name).ToArray
							Throw New ServiceException(ServiceStatus.ConfirmationRequired, My.Resources.EXT_COL_HAS_DATA).
								AddTag("confirmation", confirmation).
								AddTag("names", names)
						End If
					End If

					' Clear caches and delete columns
					If colIDs.Count > 0 Then
						' Palette entries are looked up by column ID before the deletes run,
						' inside the same transaction.
						ClearPaletteCache(colIDs)
					End If

					For Each col As ExtensionColumn In Columns
						col.Delete()
					Next

				End Using

				' Update views and clear caches
				Using tx As New CoreTransaction
					' Each affected extension gets its view rebuilt and its table cache cleared
					' once, even when several of its columns were deleted.
					For Each extID As Integer In extIDs
						ExtensionSQL.UpdateView(extID)
						Cache.TableCache.Instance.Clear(extID)
					Next
				End Using

			End Using

			' Return response
			Return ServiceResponse.OK

		End Function

		<SessionOperation()>
		Friend Function LoadColumn(colID As Integer) As ServiceResponse(Of ColumnDTO) Implements IColumnService.LoadColumn
			' GetColumn throws ColumnNotFound rather than returning Nothing, so Convert always
			' receives a loaded column.
			Dim col As ColumnDTO = Convert(GetColumn(colID))
			Return New ServiceResponse(Of ColumnDTO)(col)
		End Function

		<ServiceOperation()>
		Friend Function SaveColumn(src As ColumnDTO) As ServiceResponse Implements IColumnService.SaveColumn

			' Validate the column
			Validate(src)

			' Save the column
			Dim uniqueChanged As Boolean = False
			Try
				CoreTransaction.Commit()
				Using session As New CoreSession

					Dim propertiesChanged As Boolean = False
					Dim renamed As Boolean = False
					Dim dropdownChanged As Boolean = False
					' Holds an extension ID only when a dropdown changed on a list extension, so
					' the palette cache for that list is cleared too.
					Dim ListSearchGroups As Integer? = Nothing
					Dim extID As Integer
					Using tx As New CoreTransaction
					Try

						' Load col and make changes
						Dim col As ExtensionColumn = GetColumn(src.ID.Value)
						extID = col.Extension.Id

						If col.SetCustomId(src.CustomID, True) = False Then
							Throw New ServiceException(ServiceStatus.DuplicateCustomID, My.Resources.EXT_COL_DUPLICATE_CUSTOM_ID)
						End If
						' String.Equals is ordinal and case-sensitive, so "Total" to "total"
						' counts as a rename.
						If Not String.Equals(col.Name, src.Name) Then
							col.Name = src.Name
							renamed = True
						End If
						col.Description = src.Description
						col.Tooltip = src.Tooltip
						col.IsReadOnly = src.IsReadOnly
						' SetColumnName reports a change, and that change also requires the view
						' to be rebuilt below.
						If col.SetColumnName(src.DatabaseName) Then
							propertiesChanged = True
						End If
						If ColumnExtensions.SetProperties(col, src.Properties, False, dropdownChanged) Then
							propertiesChanged = True
						End If
						If dropdownChanged Then
							If col.Extension.IsList Then
								ListSearchGroups = col.Extension.Id
							End If
						End If
						If col.IsUniqueAllowed Then
							' SetUnique returns whether the setting changed, and the catch handler
							' reads that result.
							uniqueChanged = col.SetUnique(src.IsUnique)
						End If

						' Clear table cache if changed
						If propertiesChanged OrElse renamed Then
							Cache.TableCache.Instance.Clear(col.Extension.Id)
						End If

					Catch
						' A refused save stores nothing: under Mono the transaction's Dispose would commit it.
						CoreTransaction.Rollback()
						Throw
					End Try
					End Using

					' Clear cache
					If propertiesChanged OrElse renamed OrElse dropdownChanged Then
						Using tx As New CoreTransaction
							ClearPaletteCache(New Integer() {src.ID.Value})
							PaletteCache.Instance.Clear(ListSearchGroups)
							If propertiesChanged Then
								ExtensionSQL.UpdateView(extID)
							End If
						End Using
					End If

				End Using

				' Return response
				Return ServiceResponse.OK

			Catch ex As DatabaseException When ex.Code = 5
				Throw New ServiceException(ServiceStatus.DuplicateDatabaseName, My.Resources.EXT_COL_DUPLICATE_DATABASE_NAME)

			Catch ex As DatabaseException When ex.Code = 4
				' If this save turned uniqueness off and the database still raised code 4, the
				' message says the constraint cannot be removed. Otherwise it says the column
				' cannot be unique.
				If uniqueChanged AndAlso src.IsUnique = False Then
					Throw New ServiceException(ServiceStatus.ColumnNotUnique, "The unique constraint cannot be removed from this column.")
				Else
					Throw New ServiceException(ServiceStatus.ColumnNotUnique, "The column cannot be unique.")
				End If

			Catch ex As ServiceException
				Throw

			Catch ex As Exception
				Log.Error("Failed to save column!", ex)
				Throw New ServiceException(ServiceStatus.UnexpectedError, ex.Message)

			End Try

		End Function

		<ServiceOperation()>
		Friend Function GetBuiltInViewID(typeID As String) As ServiceResponse(Of Integer?) Implements IColumnService.GetBuiltInViewID

			' The lock is held across the database load, so concurrent first requests for a type
			' run one at a time and the load happens once per type.
			SyncLock ViewIDs

				' Get (or set) the built-in view ID for the column type
				Dim viewID As Integer? = Nothing
				If ViewIDs.TryGetValue(typeID, viewID) = False Then
					Using session As New DataSession
						Dim view As View = ElementWithCustomId(Of View, Integer).Load(GetColumnType(typeID).ViewCustomID)
						If view Is Nothing Then
							' A missing view throws before anything is stored, so the next call
							' for that type tries the load again.
							Throw New ServiceException(ServiceStatus.ViewNotFound, "View not found.")
						End If
						viewID = view.Id
						ViewIDs(typeID) = viewID
					End Using
				End If

				Return New ServiceResponse(Of Integer?)(viewID)

			End SyncLock

		End Function

		<SessionOperation()>
		Friend Function GetForms(colID As Integer) As ServiceResponse(Of ColumnReferences) Implements IColumnService.GetForms
			Dim result As ColumnReferences = Convert(ExtensionColumnUsage.GetForms(GetColumn(colID)))
			Return New ServiceResponse(Of ColumnReferences)(result)
		End Function

		<SessionOperation()>
		Friend Function GetSearchGroups(colID As Integer) As ServiceResponse(Of ColumnReferences) Implements IColumnService.GetSearchGroups
			Dim result As ColumnReferences = Convert(ExtensionColumnUsage.GetSearchGroups(GetColumn(colID)))
			Return New ServiceResponse(Of ColumnReferences)(result)
		End Function

		<SessionOperation()>
		Friend Function GetStatistics(colID As Integer) As ServiceResponse(Of ColumnStatistics) Implements IColumnService.GetStatistics
			Dim col As ExtensionColumn = GetColumn(colID)
			Dim stats As New ColumnStatistics With {
			  .Name = col.Name,
			  .RowCount = ExtensionColumnUsage.HasDataCount(col),
			  .RowCountAudit = ExtensionColumnUsage.HasAuditDataCount(col)
			}
			Return New ServiceResponse(Of ColumnStatistics)(stats)
		End Function

		<ServiceOperation()>
		Friend Function GetColumnTypes() As ServiceResponse(Of ColumnTypeCollection) Implements IColumnService.GetColumnTypes

			' Get (or set) the column types
			SyncLock ColTypes
				' An empty collection means not yet loaded. If the database lists no types, the
				' load is repeated on every call.
				If ColTypes.Count = 0 Then
					Using session As New DataSession
						For Each type As ExtensionColumnType In ExtensionColumnType.List()
							ColTypes.Add(Convert(type))
						Next
					End Using
				End If
				' Every caller receives the same shared collection instance.
				Return New ServiceResponse(Of ColumnTypeCollection)(ColTypes)
			End SyncLock

		End Function

#End Region

#Region " Helper Methods "

		Private Shared Sub ClearPaletteCache(colIDs As IEnumerable(Of Integer))
			' Finds the search groups that use any of the given columns and clears their palette
			' cache entries.
			PaletteCache.Instance.Clear(SearchGroup.ListByColIDs(colIDs))
		End Sub

		Private Shared Function Convert(src As ExtensionColumn) As ColumnDTO
			Dim result As New ColumnDTO
			result.ID = src.Id
			' The null-conditional leaves ExtensionID as Nothing for a column with no extension.
			result.ExtensionID = src.Extension?.Id
			result.TypeID = src.ColumnType.CustomId
			result.Name = src.Name
			result.Description = src.Description
			result.CustomID = src.CustomId
			result.DatabaseName = src.ColumnName
			result.Tooltip = src.Tooltip
			result.IsReadOnly = src.IsReadOnly
			result.IsUnique = src.IsUnique
			result.IsUniqueAllowed = src.IsUniqueAllowed
			result.Properties = ColumnExtensions.GetProperties(src)
			Return result
		End Function

		Private Shared Function Convert(src As ExtensionColumnType) As ColumnTypeDTO
			Dim result As New ColumnTypeDTO
			result.ID = src.CustomId
			result.Icon = src.Icon
			result.Name = src.Name
			result.Description = src.Description
			Return result
		End Function

		Private Shared Function Convert(src As IEnumerable(Of ColumnUsage)) As ColumnReferences
			Dim result As New ColumnReferences
			' Copies only the type and name of each usage, keeping the source order.
			For Each ref In src
				Dim item As New ColumnReference With {
				  .Type = ref.Type,
				  .Name = ref.Name
				}
				result.Add(item)
			Next
			Return result
		End Function

		Private Shared Function GetColumnType(typeID As String) As ExtensionColumnType
			' Turns a missing column type into a ColumnTypeNotFound service error, so callers
			' never handle Nothing.
			Dim colType As ExtensionColumnType = ExtensionColumnType.Load(typeID)
			If colType Is Nothing Then
				Throw New ServiceException(ServiceStatus.ColumnTypeNotFound, My.Resources.EXT_COL_TYPE_NOT_FOUND)
			End If
			Return colType
		End Function

		Private Shared Function GetColumn(colID As Integer) As ExtensionColumn
			' Same pattern as GetColumnType, with the ColumnNotFound status.
			Dim col As ExtensionColumn = ExtensionColumn.Load(colID)
			If col Is Nothing Then
				Throw New ServiceException(ServiceStatus.ColumnNotFound, My.Resources.EXT_COL_NOT_FOUND)
			End If
			Return col
		End Function

		Private Shared Function GetExtension(extID As Integer) As LorroZa.Core.Extensions.Extension
			' Same pattern, with the ExtensionNotFound status.
			Dim ext As LorroZa.Core.Extensions.Extension = LorroZa.Core.Extensions.Extension.Load(extID)
			If ext Is Nothing Then
				Throw New ServiceException(ServiceStatus.ExtensionNotFound, My.Resources.EXT_NOT_FOUND)
			End If
			Return ext
		End Function

		Private Shared Sub Validate(col As ColumnDTO)
			' Checks run in order and the first failure throws. A 51-character name fails at the
			' length check before the description or custom ID is looked at.
			If String.IsNullOrWhiteSpace(col.Name) Then
				Throw New ServiceException(ServiceStatus.NameRequired, My.Resources.EXT_COL_NAME_REQUIRED)
			ElseIf col.Name.Length > 50 Then
				Throw New ServiceException(ServiceStatus.InvalidName, "Name must be 50 characters or less.")
			ElseIf String.IsNullOrWhiteSpace(col.Description) = False AndAlso col.Description.Length > 1000 Then
				Throw New ServiceException(ServiceStatus.InvalidDescription, "Description must be 1000 characters or less.")
			ElseIf String.IsNullOrWhiteSpace(col.CustomID) = False Then
				If col.CustomID.Length > 50 Then
					Throw New ServiceException(ServiceStatus.InvalidCustomID, "Custom ID must be 50 characters or less.")
				ElseIf Pattern.CustomID.IsMatch(col.CustomID) = False Then
					Throw New ServiceException(ServiceStatus.InvalidCustomID, Pattern.CustomID.GetMessage("Custom ID"))
				End If
			End If
			' A blank database name skips both checks and is passed as is to SetColumnName.
			If String.IsNullOrWhiteSpace(col.DatabaseName) = False Then
				If col.DatabaseName.Length > 100 Then
					Throw New ServiceException(ServiceStatus.InvalidDatabaseName, "Database Name must be 120 characters or less.")
				ElseIf Pattern.SQLObjectName.IsMatch(col.DatabaseName) = False Then
					Throw New ServiceException(ServiceStatus.InvalidDatabaseName, Pattern.SQLObjectName.GetMessage("Database Name"))
				End If
			End If
		End Sub

#End Region

	End Class

End Namespace
