Imports System.ServiceModel
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core
Imports LorroZa.Services.Files

Namespace Services.Files
    ''' <summary>
    ''' Answers IFileTypeService lookups by turning a stored file type, or a fallback for an
    ''' unrecognised extension, into a FileTypeDTO.
    ''' </summary>
    Friend NotInheritable Class FileTypeService
        Inherits ServiceBase(Of IFileTypeService, FileTypeService)
        Implements IFileTypeService

        <ServiceOperation()> _
        Friend Function LoadType(ext As String) As ServiceResponse(Of FileTypeDTO) Implements IFileTypeService.LoadType
            ' The session and transaction stay open only while the lookup runs and the DTO is
            ' built, and the response carries copied values rather than the loaded entity.
            Using s As New CoreSession()
                Using t As New CoreTransaction()
                    ' When Load returns Nothing, the branch below builds the entry from the
                    ' extension alone.
                    Dim ft As Global.LorroZa.Core.Files.FileType = Global.LorroZa.Core.Files.FileType.Load(ext)
                    Dim dto As FileTypeDTO
                    ' An unknown extension gets a generic entry. The extension is expected to
                    ' start with a dot, e.g. ".xyz" gives "XYZ File"; an empty or null value
                    ' throws here.
                    If ft Is Nothing Then
                        dto = New FileTypeDTO With {
                            .Extension = ext,
                            .Name = String.Concat(ext.Substring(1).ToUpper(), " File"),
                            .Icon = "DOCUMENT.PNG",
                            .MimeType = "application/octet-stream"
                        }
                    Else
                        ' A found type is copied field by field, with no defaults filled in.
                        dto = New FileTypeDTO With {
                            .Extension = ft.Extension,
                            .Name = ft.Name,
                            .Icon = ft.Icon,
                            .MimeType = ft.MimeType
                        }
                    End If

                    ' Both branches end here, so every call that does not throw returns exactly
                    ' one DTO.
                    Return New ServiceResponse(Of FileTypeDTO)(dto)
                End Using
            End Using
        End Function
    End Class
End Namespace
