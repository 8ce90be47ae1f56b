' Reads and writes three system flags through session operations, mapping between SystemFlags and
' SystemFlagsDTO.
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core.Settings
Imports LorroZa.Services.Settings

Namespace Services.Settings

    Friend NotInheritable Class SystemFlagsService
        Inherits ServiceHost(Of ISystemFlagsService, SystemFlagsService)
        Implements ISystemFlagsService

        <SessionOperation()>
        Friend Function LoadSystemFlags() As ServiceResponse(Of SystemFlagsDTO) Implements ISystemFlagsService.LoadSystemFlags
            ' The DTO carries only CustomForm, HtmlTemplateForm and ProcessKeyHiddenFolders, so a
            ' client sees no other flag values.
            Dim flgs = SystemFlags.Load
            Dim dto As New SystemFlagsDTO() With {.CustomForm = flgs.CustomForm,
                                                  .HtmlTemplateForm = flgs.HtmlTemplateForm,
                                                  .ProcessKeyHiddenFolders = flgs.ProcessKeyHiddenFolders}
            Return New ServiceResponse(Of SystemFlagsDTO)(dto)
        End Function

        <SessionOperation()>
        Friend Function SaveSystemFlags(ByVal src As SystemFlagsDTO) As ServiceResponse Implements ISystemFlagsService.SaveSystemFlags
            ' The current flags are loaded before copying, so only these three fields are
            ' overwritten; anything else SystemFlags holds is saved back as it was loaded.
            Dim dest = SystemFlags.Load
            dest.CustomForm = src.CustomForm
            dest.HtmlTemplateForm = src.HtmlTemplateForm
            dest.ProcessKeyHiddenFolders = src.ProcessKeyHiddenFolders
            dest.Save()
            Return ServiceResponse.OK
        End Function

    End Class

End Namespace
