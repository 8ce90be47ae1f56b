' Handles creating, renaming, loading and deleting search groups, and adding and removing the
' column items in them. Before any change, DTO input goes through Validate, which trims and checks
' the name in place, and group IDs go through LoadSearchGroup, which turns a missing group into a
' NotFound error. When an existing group's name or items change, that group's PaletteCache entry
' is cleared. Creating a new group does not touch the cache.
Imports PostSharp.Aspects
Imports Sydatra
Imports Sydatra.Services
Imports Sydatra.Server.Services
Imports LorroZa.Services.Extensions
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Extensions

Namespace Services.Extensions

    Friend NotInheritable Class SearchGroupService
        Inherits ServiceHost(Of ISearchGroupService, SearchGroupService)
        Implements ISearchGroupService

#Region "Add"

        <SessionOperation>
        Friend Function AddGroup(grp As SearchGroupDTO) As ServiceResponse(Of Guid?) Implements ISearchGroupService.AddGroup

            ' Validate trims grp.Name in place, so "  Sales " is stored as "Sales".
            Validate(grp)

            Dim rec As New SearchGroup With {
                .Name = grp.Name
            }

            ' DocTypeID takes precedence: when both IDs are set, EntTypeID is ignored and only
            ' DocTypeID is set on the record. When neither is set, a BizValidation error is thrown
            ' before anything is persisted.
            If grp.DocTypeID.HasValue Then
                rec.DocTypeID = grp.DocTypeID.Value
            ElseIf grp.EntTypeID.HasValue Then
                rec.EntTypeID = grp.EntTypeID.Value
            Else
                Throw New ServiceException(ServiceStatus.BizValidation, "Entity Type ID is required.")
            End If

            rec.Persist()

            Return New ServiceResponse(Of Guid?)(rec.Id)

        End Function

        <SessionOperation>
        Friend Function AddGroupItems(req As AddGroupItemsRequest) As ServiceResponse(Of AddGroupItemsResult) Implements ISearchGroupService.AddGroupItems

            Dim grp As SearchGroup = LoadSearchGroup(req.GroupID)
            ' The group's existing column IDs are read once, before the loop, and used to skip
            ' columns the group already has.
            Dim existingIDs As HashSet(Of Integer) = SearchGroupItem.GetColumnIDs(grp.Id)

            Dim result As New AddGroupItemsResult

            For Each colID As Integer In req.ColumnIDs
                ' Because of this skip, result.ItemIDs holds only newly created items. If every
                ' requested column already exists, the list stays empty.
                If existingIDs.Contains(colID) Then Continue For
                Dim item As New SearchGroupItem(req.GroupID, colID)
                item.Persist()
                result.ItemIDs.Add(item.Id)
            Next

            ' The cache is cleared only when at least one item was actually added.
            If result.ItemIDs.Count > 0 Then
                ClearCache(grp)
            End If

            Return New ServiceResponse(Of AddGroupItemsResult)(result)

        End Function

#End Region

#Region "Delete"

        <SessionOperation>
        Friend Function DeleteGroup(grpID As Guid) As ServiceResponse Implements ISearchGroupService.DeleteGroup

            Dim grp As SearchGroup = LoadSearchGroup(grpID)

            ' The cache is cleared from the loaded group before grp.Delete runs.
            ClearCache(grp)
            grp.Delete()

            Return ServiceResponse.OK

        End Function

        <SessionOperation>
        Friend Function DeleteGroupItems(req As DeleteGroupItemsRequest) As ServiceResponse Implements ISearchGroupService.DeleteGroupItems

            ' Holds each affected group once, so the cache is cleared once per group even when
            ' several deleted items share it.
            Dim groups As New Dictionary(Of Guid, SearchGroup)

            For Each itemID As Guid In req.ItemIDs
                Dim item As SearchGroupItem = SearchGroupItem.Load(itemID)
                ' Unknown item IDs are skipped instead of failing the request.
                If item Is Nothing Then Continue For

                If Not groups.ContainsKey(item.GroupID) Then
                    Dim grp As SearchGroup = SearchGroup.Load(item.GroupID)
                    ' If an item's group cannot be loaded, the item is still deleted, but no cache
                    ' is cleared for that group.
                    If grp IsNot Nothing Then groups(grp.Id) = grp
                End If

                item.Delete()
            Next

            ' Caches are cleared only after all the items are deleted.
            For Each grp As SearchGroup In groups.Values
                ClearCache(grp)
            Next

            Return ServiceResponse.OK

        End Function

#End Region

#Region "Load"

        <SessionOperation>
        Friend Function LoadGroup(grpID As Guid) As ServiceResponse(Of SearchGroupDTO) Implements ISearchGroupService.LoadGroup

            Dim rec As SearchGroup = LoadSearchGroup(grpID)

            Dim dto As New SearchGroupDTO With {
                .ID = rec.Id,
                .Name = rec.Name,
                .DocTypeID = rec.DocTypeID,
                .EntTypeID = rec.EntTypeID
            }

            Return New ServiceResponse(Of SearchGroupDTO)(dto)

        End Function

#End Region

#Region "Save"

        <SessionOperation>
        Friend Function SaveGroup(src As SearchGroupDTO) As ServiceResponse Implements ISearchGroupService.SaveGroup

            Validate(src)

            ' src.ID must have a value, because reading Nullable.Value when it is Nothing throws
            ' InvalidOperationException.
            Dim grp As SearchGroup = LoadSearchGroup(src.ID.Value)

            ' The comparison is ordinal and case-sensitive, so changing "Sales" to "sales" counts
            ' as a change. Only the name is applied; the DocTypeID and EntTypeID in src are
            ' ignored.
            If Not String.Equals(grp.Name, src.Name) Then
                grp.Name = src.Name
                ClearCache(grp)
            End If

            Return ServiceResponse.OK

        End Function

#End Region

#Region "Helpers"

        Private Shared Function LoadSearchGroup(grpID As Guid) As SearchGroup

            Dim grp As SearchGroup = SearchGroup.Load(grpID)
            If grp Is Nothing Then Throw New ServiceException(ServiceStatus.NotFound, "Group not found.")

            Return grp

        End Function

        Private Shared Sub ClearCache(grp As SearchGroup)
            PaletteCache.Instance.Clear(grp)
        End Sub

        ''' <summary>
        ''' The length check runs on the trimmed name. For example, a 252-character input with a
        ''' space at each end trims to 250 characters and passes.
        ''' </summary>
        Private Shared Sub Validate(grp As SearchGroupDTO)

            If String.IsNullOrWhiteSpace(grp.Name) Then
                Throw New ServiceException(ServiceStatus.BadRequest, "Name is required.")
            End If
            grp.Name = grp.Name.Trim()
            If grp.Name.Length > 250 Then
                Throw New ServiceException(ServiceStatus.BadRequest, "Name must be 250 characters or less.")
            End If

        End Sub

#End Region

    End Class

End Namespace
