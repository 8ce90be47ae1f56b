' Runs session operations on theme colors. Custom colors can be added, edited, deleted, listed,
' exported and imported, while branding colors only have their stored values loaded, saved,
' exported and imported. Each write path reads the current set from ThemeColors, changes it and
' writes it back while holding ThemeColors.Lock, so concurrent sessions cannot interleave and lose
' each other's changes. Failures reach the caller as a ServiceException carrying an IColorService
' error code and a resource message. The private helpers at the end translate between the stored
' ThemeColor and the DTOs that the operations accept and return.
Imports Sydatra.Server.Services
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Collections
Imports Sydatra.Services

Imports LorroZa.Services.Themes
Imports LorroZa.Core.Themes

Imports System.IO

Namespace Services.Themes

    ''' <summary>
    ''' Provides methods for tasks associated with colors.
    ''' </summary>
    Friend NotInheritable Class ColorService
        Inherits ServiceHost(Of IColorService, ColorService)
        Implements IColorService

#Region " Custom Color Maintainance "

        ''' <summary>
        ''' Adds a custom color.
        ''' </summary>
        ''' <param name="src">The data for the color.</param>
        ''' <entrypoint>AddCustomColor</entrypoint>
        <Sydatra.Server.Services.SessionOperation>
        <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1011")>
        Friend Function AddCustomColor(src As CustomColorDTO) As Sydatra.Services.ServiceResponse Implements IColorService.AddCustomColor
            ' Validation runs before the lock is taken, so invalid input throws before anything is
            ' read or written.
            CustomColorValidator.Validate(src)
            ' The uniqueness checks and the write-back must happen under one lock. Otherwise two
            ' adds with the same ID could both pass the check, and the later SetCustomColors would
            ' silently drop the earlier color.
            SyncLock ThemeColors.Lock
                Dim ret As ThemeColor = FromCustom(src)
                Dim lst As ThemeColors = ThemeColors.GetCustomColors()
                ' An existing ID is rejected instead of overwritten, because the indexer
                ' assignment below would otherwise replace that color.
                If lst.ContainsKey(ret.ID) Then
                    Throw New Sydatra.Server.Services.ServiceException(IColorService.Error.InvalidID, My.Resources.Resources.THEME_COLOR_ID_NOT_UNIQUE_CUSTOM)
                End If
                ' The unique name must also be free among custom colors, so ID and name clashes
                ' are reported with different error codes.
                If lst.GetUniqueNames().Contains(ret.UniqueName) Then
                    Throw New Sydatra.Server.Services.ServiceException(IColorService.Error.InvalidName, My.Resources.Resources.THEME_COLOR_NAME_NOT_UNIQUE_CUSTOM)
                End If
                ' The new color is inserted into the working collection and is only persisted by
                ' the SetCustomColors call that follows.
                lst(ret.ID) = ret
                ThemeColors.SetCustomColors(lst)
            End SyncLock
            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' Deletes the specified custom colors.
        ''' </summary>
        ''' <param name="colorIDs">The list of custom colors.</param>
        ''' <entrypoint>DeleteCustomColors</entrypoint>
        <Sydatra.Server.Services.SessionOperation>
        <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1011")>
        Friend Function DeleteCustomColors(colorIDs As StringCollection) As Sydatra.Services.ServiceResponse Implements IColorService.DeleteCustomColors
            SyncLock ThemeColors.Lock
                Dim lst As ThemeColors = ThemeColors.GetCustomColors()
                Dim changed As Boolean = False
                ' IDs that are not present are ignored, so deleting an unknown or already removed
                ' color is not an error.
                For Each id As String In colorIDs
                    ' Or, unlike OrElse, evaluates both sides. Remove therefore runs for every ID
                    ' even after changed is already True. With IDs "a", "b" where only "a" exists,
                    ' "a" is removed and changed stays True through "b".
                    changed = changed Or lst.Remove(id)
                Next
                ' Nothing is written back when no ID matched, including when colorIDs is empty.
                If changed Then ThemeColors.SetCustomColors(lst)
            End SyncLock
            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' Gets all custom colors.
        ''' </summary>
        ''' <entrypoint>GetCustomColors</entrypoint>
        <Sydatra.Server.Services.SessionOperation>
        <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1011")>
        Friend Function GetCustomColors() As Sydatra.Services.ServiceResponse(Of CustomColorCollection) Implements IColorService.GetCustomColors
            ' This read takes no lock, so it can run alongside a write from another session.
            Dim lst As ThemeColors = ThemeColors.GetCustomColors()
            Dim ret As New CustomColorCollection
            ' Results are sorted by display name, not by ID. For example, names "Teal" and "Amber"
            ' come back as Amber, then Teal.
            For Each o In lst.Values.OrderBy(Function(c) c.Name)
                ret.Add(ToCustom(o))
            Next
            Return New ServiceResponse(Of CustomColorCollection)(ret)
        End Function

        ''' <summary>
        ''' Gets a custom color.
        ''' </summary>
        ''' <param name="colorID">The ID of the color to get.</param>
        ''' <entrypoint>LoadCustomColor</entrypoint>
        <Sydatra.Server.Services.SessionOperation>
        <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1011")>
        Friend Function LoadCustomColor(colorID As String) As Sydatra.Services.ServiceResponse(Of CustomColorDTO) Implements IColorService.LoadCustomColor
            Dim lst As ThemeColors = ThemeColors.GetCustomColors()
            Dim src As ThemeColor = Nothing
            ' An unknown ID throws ColorNotFound instead of returning an empty DTO.
            If Not lst.TryGetValue(colorID, src) Then
                Throw New Sydatra.Server.Services.ServiceException(IColorService.Error.ColorNotFound, My.Resources.Resources.THEME_COLOR_NOT_FOUND)
            End If
            Dim ret As CustomColorDTO = ToCustom(src)
            Return New ServiceResponse(Of CustomColorDTO)(ret)
        End Function

        ''' <summary>
        ''' Saves custom color.
        ''' </summary>
        ''' <param name="src">The data for the color.</param>
        ''' <entrypoint>SaveCustomColor</entrypoint>
        <Sydatra.Server.Services.SessionOperation>
        <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1011")>
        Friend Function SaveCustomColor(src As CustomColorDTO) As Sydatra.Services.ServiceResponse Implements IColorService.SaveCustomColor
            CustomColorValidator.Validate(src)
            SyncLock ThemeColors.Lock
                Dim lst As ThemeColors = ThemeColors.GetCustomColors()
                Dim trg As ThemeColor = Nothing
                ' Saving edits an existing color only. An ID that is not stored throws
                ' ColorNotFound rather than creating the color, which is what AddCustomColor is
                ' for.
                If Not lst.TryGetValue(src.ID, trg) Then
                    Throw New Sydatra.Server.Services.ServiceException(IColorService.Error.ColorNotFound, My.Resources.Resources.THEME_COLOR_NOT_FOUND)
                End If
                ' The comparison ignores case. A unique name that differs from the stored one only
                ' in letter case counts as unchanged, and in that case neither the uniqueness
                ' check nor the Name assignment runs.
                If Not String.Equals(trg.UniqueName, src.UniqueName, StringComparison.OrdinalIgnoreCase) Then
                    ' The name is checked only when it really changes. Otherwise the color's own
                    ' current name would be found in the list and reported as a clash.
                    If lst.GetUniqueNames().Contains(src.UniqueName) Then
                        Throw New Sydatra.Server.Services.ServiceException(IColorService.Error.InvalidName, My.Resources.Resources.THEME_COLOR_NAME_NOT_UNIQUE_CUSTOM)
                    End If
                    trg.Name = src.Name
                End If
                ' The stored ThemeColor is changed in place, and the SetCustomColors call after
                ' these assignments writes the collection back.
                trg.Description = src.Description
                trg.DarkValue = src.DarkValue
                trg.LightValue = src.LightValue
                ThemeColors.SetCustomColors(lst)
            End SyncLock
            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' Exports custom colors to an XML document.
        ''' </summary>
        ''' <entrypoint>ExportCustomColors</entrypoint>
        <Sydatra.Server.Services.SessionOperation>
        <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1011")>
        Friend Function ExportCustomColors() As Sydatra.Services.ServiceResponse(Of ExportResponse) Implements IColorService.ExportCustomColors
            ' The lock is held during the export so that it sees a consistent set of custom
            ' colors. Returning from inside the SyncLock still releases the lock.
            SyncLock ThemeColors.Lock
                Dim ret As ExportResponse = CustomColorExporter.Export()
                Return New ServiceResponse(Of ExportResponse)(ret)
            End SyncLock
        End Function

        ''' <summary>
        ''' Imports custom colors from an XML document.
        ''' </summary>
        ''' <param name="filePath">The path to the file to parse.</param>
        ''' <entrypoint>ImportCustomColors</entrypoint>
        <Sydatra.Server.Services.SessionOperation>
        <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1011")>
        Friend Function ImportCustomColors(filePath As String) As Sydatra.Services.ServiceResponse Implements IColorService.ImportCustomColors
            ' The extension check is an ordinal, case-sensitive match that includes the dot. So
            ' "colors.ccx" passes, while "colors.CCX" or a path with no extension (which gives an
            ' empty string) is rejected before any file work.
            If Not String.Equals(System.IO.Path.GetExtension(filePath), ".ccx") Then
                Throw New Sydatra.Server.Services.ServiceException(IColorService.Error.InvalidExtension, My.Resources.Resources.THEME_COLOR_INVALID_EXTENSION, ".ccx")
            End If
            ' The import runs under the same lock as the other custom color writes, so it cannot
            ' interleave with an add, save or delete.
            SyncLock ThemeColors.Lock
                CustomColorImporter.Import(filePath)
            End SyncLock
            Return ServiceResponse.OK
        End Function

#End Region

#Region " Branding Color Maintainance "

        ''' <summary>
        ''' Gets all branding colors.
        ''' </summary>
        ''' <entrypoint>LoadBrandingColors</entrypoint>
        <Sydatra.Server.Services.SessionOperation>
        <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1011")>
        Friend Function LoadBrandingColors() As Sydatra.Services.ServiceResponse(Of BrandingColorCollection) Implements IColorService.LoadBrandingColors
            Dim ret As New BrandingColorCollection()
            ' The branding definitions are read before the lock is taken. Only the stored values
            ' are read under it.
            Dim lst As ThemeColors = ThemeColors.GetBrandingColors()
            SyncLock ThemeColors.Lock
                Dim values As ThemeColorValues = ThemeColors.GetBrandingColorValues()
                ' One DTO is produced for each branding definition, keyed by its ID, whether or
                ' not a value has been stored for it.
                For Each o In lst.Values
                    Dim v As String = Nothing
                    If values.TryGetValue(o.ID, v) Then
                        ret(o.ID) = ToBranding(o, v)
                    Else
                        ' A branding color with no stored value is still returned, with a Nothing
                        ' Value, so callers see every branding color.
                        ret(o.ID) = ToBranding(o, Nothing)
                    End If
                Next
            End SyncLock
            Return New ServiceResponse(Of BrandingColorCollection)(ret)
        End Function

        ''' <summary>
        ''' Saves the specified branding colors.
        ''' </summary>
        ''' <param name="colors">The list of branding colors.</param>
        ''' <entrypoint>SaveBrandingColors</entrypoint>
        <Sydatra.Server.Services.SessionOperation>
        <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1011")>
        Friend Function SaveBrandingColors(colors As BrandingColorCollection) As Sydatra.Services.ServiceResponse Implements IColorService.SaveBrandingColors
            Dim lst As ThemeColors = ThemeColors.GetBrandingColors()
            SyncLock ThemeColors.Lock
                Dim values As ThemeColorValues = ThemeColors.GetBrandingColorValues()
                ' The loop covers only known branding definitions, so entries in colors whose IDs
                ' are not branding colors are ignored.
                For Each o In lst.Values
                    Dim v As BrandingColorDTO = Nothing
                    ' Missing entries and blank or whitespace-only values leave the stored value
                    ' as it was. This call therefore updates or adds values but never clears one.
                    If colors.TryGetValue(o.ID, v) AndAlso Not String.IsNullOrWhiteSpace(v.Value) Then
                        values(o.ID) = v.Value
                    End If
                Next
                ' The values are written back even when no entry changed.
                ThemeColors.SetBrandingColorValues(values)
            End SyncLock
            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' Exports branding colors to an XML document.
        ''' </summary>
        ''' <entrypoint>ExportBrandingColors</entrypoint>
        <Sydatra.Server.Services.SessionOperation>
        <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1011")>
        Friend Function ExportBrandingColors() As Sydatra.Services.ServiceResponse(Of ExportResponse) Implements IColorService.ExportBrandingColors
            ' The branding export is done under the shared lock so that it does not read values
            ' while another session is saving them.
            SyncLock ThemeColors.Lock
                Dim ret As ExportResponse = BrandingColorExporter.Export()
                Return New ServiceResponse(Of ExportResponse)(ret)
            End SyncLock
        End Function

        ''' <summary>
        ''' Imports branding colors from an XML document.
        ''' </summary>
        ''' <param name="filePath">The path to the file to parse.</param>
        ''' <entrypoint>ImportBrandingColors</entrypoint>
        <Sydatra.Server.Services.SessionOperation>
        <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1011")>
        Friend Function ImportBrandingColors(filePath As String) As Sydatra.Services.ServiceResponse Implements IColorService.ImportBrandingColors
            ' Only the exact ".bcx" extension is accepted. The match is ordinal and
            ' case-sensitive, as in the custom color import.
            If Not String.Equals(System.IO.Path.GetExtension(filePath), ".bcx") Then
                Throw New Sydatra.Server.Services.ServiceException(IColorService.Error.InvalidExtension, My.Resources.Resources.THEME_COLOR_INVALID_EXTENSION, ".bcx")
            End If
            ' Serialized with the other writes through ThemeColors.Lock, like SaveBrandingColors.
            SyncLock ThemeColors.Lock
                BrandingColorImporter.Import(filePath)
            End SyncLock
            Return ServiceResponse.OK
        End Function

#End Region

#Region " DTO Translation "

        ''' <summary>
        ''' Converts a CustomColorDTO to a ThemeColor.
        ''' </summary>
        ''' <param name="src">The source to convert.</param>
        ''' <returns>The resulting ThemeColor.</returns>
        Private Shared Function FromCustom(src As CustomColorDTO) As ThemeColor
            Dim ret As New ThemeColor()
            ret.ID = src.ID
            ret.Name = src.Name
            ' Every color built here gets the fixed group "Custom" and is flagged both as custom
            ' and as assignable. The DTO carries none of these, so they are always set here,
            ' whatever the caller sends.
            ret.Group = "Custom"
            ret.Description = src.Description
            ret.IsCustom = True
            ret.IsAssignable = True
            ret.DarkValue = src.DarkValue
            ret.LightValue = src.LightValue
            Return ret
        End Function

        ''' <summary>
        ''' Converts a ThemeColor to a BrandingColorDTO.
        ''' </summary>
        ''' <param name="src">The source to convert.</param>
        ''' <param name="value">The custom value.</param>
        ''' <returns>The resulting BrandingColorDTO.</returns>
        Private Shared Function ToBranding(src As ThemeColor, value As String) As BrandingColorDTO
            Dim ret As New BrandingColorDTO()
            ret.ID = src.ID
            ret.Category = src.Category
            ret.Name = src.Name
            ret.Description = src.Description
            ' The value is Nothing when no branding value has been stored for this ID.
            ret.Value = value
            Return ret
        End Function

        ''' <summary>
        ''' Converts a ThemeColor to a CustomColorDTO.
        ''' </summary>
        ''' <param name="src">The source to convert.</param>
        ''' <returns>The resulting CustomColorDTO.</returns>
        Private Shared Function ToCustom(src As ThemeColor) As CustomColorDTO
            ' Only the fields a custom color DTO carries are copied. Group and the custom and
            ' assignable flags are left out because FromCustom always fills them in again.
            Dim ret As New CustomColorDTO()
            ret.ID = src.ID
            ret.Name = src.Name
            ret.Description = src.Description
            ret.DarkValue = src.DarkValue
            ret.LightValue = src.LightValue
            Return ret
        End Function

#End Region

    End Class

End Namespace
