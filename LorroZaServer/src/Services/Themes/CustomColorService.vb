' Handles the service operations for user-defined theme colors: adding, editing, deleting,
' loading, listing, exporting and importing them. Custom colors are stored under IDs that carry a
' custom prefix. The DTO carries the ID without it, so AddCustomPrefix is applied to incoming IDs
' and Convert strips the prefix on the way out. Each write operation takes ThemeColors.CustomLock,
' reads the custom set with GetCustom, changes it, and writes it back with SetCustom, so that
' concurrent writes do not overwrite each other. LoadColor and ListColors read without the lock.
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Contracts
Imports LorroZa.Services
Imports LorroZa.Services.Themes
Imports LorroZa.Core.Themes

Namespace Services.Themes
Friend NotInheritable Class CustomColorService
    Inherits ServiceHost(Of ICustomColorService, CustomColorService)
    Implements ICustomColorService


    ''' <summary>
    ''' Validates the DTO, then refuses the color if there is any clash. The raw ID may already
    ''' exist among the standard colors, the prefixed ID among the custom colors, or the UniqueName
    ''' in either set. Each clash has its own message, so the caller can tell which set it came
    ''' from.
    ''' </summary>
    <SessionOperation()> Friend Function AddColor(ByVal src as ThemeColorDTO) as ServiceResponse implements ICustomColorService.AddColor
        CustomColorValidator.Validate(src)

        SyncLock ThemeColors.CustomLock
            Dim colors As ThemeColors = ThemeColors.GetColors()
            ' The standard set is checked with the unprefixed ID, while the custom set at the next
            ' check uses the prefixed key, because custom entries are stored prefixed.
            If colors.ContainsKey(src.ID) Then
                Throw New ServiceException(ServiceExceptionCodes.ValueNotValid, My.Resources.Resources.THEME_COLOR_ID_NOT_UNIQUE)
            End If

            Dim customData As ThemeColors = ThemeColors.GetCustom()
            If customData.ContainsKey(ThemeColor.AddCustomPrefix(src.ID)) Then
                Throw New ServiceException(ServiceExceptionCodes.ValueNotValid, My.Resources.Resources.THEME_COLOR_ID_NOT_UNIQUE_CUSTOM)
            End If
            If colors.GetUniqueNames().Contains(src.UniqueName) Then
                Throw New ServiceException(ServiceExceptionCodes.ValueNotUnique, My.Resources.Resources.THEME_COLOR_NAME_NOT_UNIQUE)
            End If
            If customData.GetUniqueNames().Contains(src.UniqueName) Then
                Throw New ServiceException(ServiceExceptionCodes.ValueNotUnique, My.Resources.Resources.THEME_COLOR_NAME_NOT_UNIQUE_CUSTOM)
            End If

            ' Group is forced to "Custom" and IsRequired to False whatever the DTO holds, and the
            ' stored ID is always the prefixed one.
            Dim color As New ThemeColor With {
                    .ID = ThemeColor.AddCustomPrefix(src.ID),
                    .Name = src.Name,
                    .Group = "Custom",
                    .Category = src.Category,
                    .Description = src.Description,
                    .IsRequired = False
            }

            ' The checks above have already ruled out an existing entry, so this assignment only
            ' ever adds.
            customData(color.ID) = color
            ThemeColors.SetCustom(customData)
        End SyncLock

        Return ServiceResponse.OK

    End Function


    ''' <summary>
    ''' IDs that match no custom color are skipped silently, and the call still returns OK.
    ''' </summary>
    <SessionOperation()> Friend Function DeleteColors(ByVal colorIDs as StringCollection) as ServiceResponse implements ICustomColorService.DeleteColors
        SyncLock ThemeColors.CustomLock
            Dim customData As ThemeColors = ThemeColors.GetCustom()
            ' Holds the prefixed keys that were actually removed. Duplicates in colorIDs,
            ' including ones that differ only in case, are kept once.
            Dim deletedColors As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each id As String In colorIDs
                Dim key As String = ThemeColor.AddCustomPrefix(id)
                If customData.Remove(key) Then
                    deletedColors.Add(key)
                End If
            Next

            ' If we deleted at least one color...
            If deletedColors.Count > 0 Then
                ' Drops the removed keys from every theme's Custom entries, so no theme keeps a
                ' value for a color that no longer exists.
                For Each currentTheme As Theme In Theme.List()
                    For Each id As String In deletedColors
                        currentTheme.Custom.Remove(id)
                    Next
                Next
                ' Only written back when something was removed, so a request that matches nothing
                ' writes nothing.
                ThemeColors.SetCustom(customData)
            End If

        End SyncLock

        Return ServiceResponse.OK

    End Function

    ''' <summary>
    ''' Looks the color up by its prefixed key and throws ValueNotFound if it is missing.
    ''' </summary>
    <SessionOperation()> Friend Function LoadColor(byval colorID As String) as ServiceResponse(Of ThemeColorDTO) Implements ICustomColorService.LoadColor

        Dim result As ThemeColor = Nothing
        Dim colors As ThemeColors = ThemeColors.GetCustom()
        Dim id As String = ThemeColor.AddCustomPrefix(colorID)
        If Not colors.TryGetValue(id, result) Then
            Throw New ServiceException(ServiceExceptionCodes.ValueNotFound, My.Resources.Resources.THEME_COLOR_NOT_FOUND)
        End If

        Dim dto As ThemeColorDTO = Convert(result)

        Return New ServiceResponse(Of ThemeColorDTO)(dto)
    End Function


    ''' <summary>
    ''' The ID only selects which color to update; it cannot be changed here. Validation runs before
    ''' the lock is taken.
    ''' </summary>
    <SessionOperation()> Friend Function SaveColor(ByVal src as ThemeColorDTO) as ServiceResponse implements ICustomColorService.SaveColor
        CustomColorValidator.Validate(src)

        SyncLock ThemeColors.CustomLock
            Dim customData As ThemeColors = ThemeColors.GetCustom()
            Dim id As String = ThemeColor.AddCustomPrefix(src.ID)
            Dim customColor As ThemeColor = Nothing
            If Not customData.TryGetValue(id, customColor) Then
                Throw New ServiceException(ServiceExceptionCodes.ValueNotFound, My.Resources.Resources.THEME_COLOR_NOT_FOUND)
            End If

            ' The comparison ignores case, so changing only the case of the unique name skips the
            ' uniqueness checks. Name and Category are assigned only inside this branch, so an
            ' edit that keeps the same unique name updates only Description.
            If Not String.Equals(customColor.UniqueName, src.UniqueName, StringComparison.OrdinalIgnoreCase) Then
                If ThemeColors.GetColors().GetUniqueNames().Contains(src.UniqueName) Then
                    Throw New ServiceException(ServiceExceptionCodes.ValueNotUnique, My.Resources.Resources.THEME_COLOR_NAME_NOT_UNIQUE)
                End If

                If customData.GetUniqueNames().Contains(src.UniqueName) Then
                    Throw New ServiceException(ServiceExceptionCodes.ValueNotUnique, My.Resources.Resources.THEME_COLOR_NAME_NOT_UNIQUE_CUSTOM)
                End If

                customColor.Name = src.Name
                customColor.Category = src.Category
            End If

            customColor.Description = src.Description
            ThemeColors.SetCustom(customData)
        End SyncLock

        Return ServiceResponse.OK

    End Function

    ''' <summary>
    ''' Returns every custom color sorted by Name, converted to DTOs with the prefix removed.
    ''' </summary>
    <SessionOperation()> Friend Function ListColors() As ServiceResponse(Of CustomColorCollection) implements ICustomColorService.ListColors
        Dim colors As ThemeColors = ThemeColors.GetCustom()
        Dim results As New CustomColorCollection

        For Each color As ThemeColor in colors.Values.OrderBy(Function(c) c.Name)
            results.Add(Convert(color))
        Next
        Return New ServiceResponse(Of CustomColorCollection)(results)
    End Function


    <SessionOperation()> Friend Function ExportColors() As ServiceResponse(of ExportResponse) implements ICustomColorService.ExportColors
        Dim results As ExportResponse = CustomColorExporter.Export()
        Return New ServiceResponse(Of ExportResponse)(results)
    End Function

    <SessionOperation()> Friend Function ImportColors(byval filePath As String) As ServiceResponse  implements ICustomColorService.ImportColors
        ' The comparison is ordinal and case-sensitive, so "colors.CXP" is rejected while
        ' "colors.cxp" passes on to the importer.
        If Not String.Equals(IO.Path.GetExtension(filePath), ".cxp") Then
            Throw New ServiceException(ServiceExceptionCodes.FileNotValid, My.Resources.Resources.THEME_COLOR_INVALID_EXTENSION)
        End If

        CustomColorImporter.Import(filePath)

        Return ServiceResponse.OK
    End Function

    ''' <summary>
    ''' A blank Group is filled with "Custom" on the source object itself, not only on the DTO.
    ''' IsCustom is always True, because both callers pass colors taken from GetCustom.
    ''' </summary>
    Private Shared Function Convert(ByVal src As ThemeColor) As ThemeColorDTO
        If String.IsNullOrWhiteSpace(src.Group) Then
            src.Group = "Custom"
        End If

        Return New ThemeColorDTO With {
            .ID = ThemeColor.RemoveCustomPrefix(src.ID),
            .Name = src.Name,
            .Group = src.Group,
            .Category = src.Category,
            .Description = src.Description,
            .IsCustom = True,
            .IsRequired = src.IsRequired
        }
    End Function
   
End Class
End Namespace
