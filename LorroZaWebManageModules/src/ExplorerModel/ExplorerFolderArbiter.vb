' Moves explorer folders between the service DTO and the UI object used by the edit screens. A
' generated folder takes its parent from the "parentId" property and starts active. Existing
' folders are loaded by ID, and a service error there goes to RuleViolationManager. Create builds
' an AddFolderRequest from the UI object and writes the returned id back into it. Commit saves the
' DTO, and its errors are collected rather than raised. Both mapping directions use the base copy
' first and then convert Form separately through FormMappings.
Imports Sydatra.Services.Extensions
Imports Sydatra.Client.Extensions
Imports LorroZa.Services.Explorer.Model
Imports LorroZa.Web.UI.FeatureSets

Namespace ExplorerModel
    Public Class ExplorerFolderUIO
        Public Property Id As Integer?
        Public Property ParentId As Integer?
        Public Property CustomId As String
        Public Property Icon As String
        Public Property Name As String
        Public Property Description As String
        Public Property HasChildren As Boolean
        Public Property IsActive As Boolean
        Public Property IsHidden As Boolean
        Public Property IsTab As Boolean
        Public Property Form As FormUIO
        Public Property FormTypeId As String
        Public Property ExtensionId As Integer?
        Public Property DocumentTypeId As Integer?
        Public Property DocumentTypeName As String
        Public Property ExpressionId As Guid?
        Public Property ExpressionName As String
    End Class

    Public Class ExplorerFolderArbiter
        Inherits Arbiter(Of ExplorerFolderDTO, ExplorerFolderUIO)

        ''' <summary>
        ''' Created once in the constructor; every load, save and add call in this arbiter goes
        ''' through this single client.
        ''' </summary>
        Private _explorerFolderService As IExplorerModelService

        Public Sub New()
            _explorerFolderService = New ExplorerModelServiceClient()
        End Sub

        Private ReadOnly Property ParentId As Integer?
            Get
                ' Read from the arbiter's Properties under the key "parentId"; only OnGenerate
                ' uses it.
                Return Properties.GetValue(Of Integer)("parentId")
            End Get
        End Property

        Protected Overrides Function OnGenerate() As ExplorerFolderDTO
            Dim folder As ExplorerFolderDTO = MyBase.OnGenerate()

            folder.ParentID = ParentId
            folder.IsActive = True

            Return folder
        End Function

        Protected Overrides Function OnLoad() As ExplorerFolderDTO
            Dim folder As ExplorerFolderDTO = Nothing

            ' ID must hold a value here. On a service error, the error is passed to
            ' RuleViolationManager.Throw instead of returning data.
            With _explorerFolderService.LoadFolder(ID.Value)
                If .HasError Then
                    RuleViolationManager.[Throw](.Error)
                Else
                    folder = .Data
                End If
            End With

            Return folder
        End Function

        Protected Overrides Sub OnCommit(dto As ExplorerFolderDTO)
            With _explorerFolderService.SaveFolder(dto)
                If .HasError Then
                    Errors.AddError(.Error)
                End If
            End With
        End Sub

        ''' <summary>
        ''' Builds the request from InnerTarget, not from the dto argument. uio.ParentId.Value
        ''' throws InvalidOperationException if ParentId is Nothing.
        ''' </summary>
        Protected Overrides Sub OnCreate(dto As ExplorerFolderDTO)
            Dim uio = InnerTarget

            With _explorerFolderService.AddFolder(
                    New AddFolderRequest() With {
                        .CustomID = uio.CustomId,
                        .Description = uio.Description,
                        .FormTypeID = uio.FormTypeId,
                        .ExtensionID = uio.ExtensionId,
                        .Icon = uio.Icon,
                        .IsActive = uio.IsActive,
                        .IsHidden = uio.IsHidden,
                        .IsTab = uio.IsTab,
                        .Name = uio.Name,
                        .ParentID = uio.ParentId.Value
                    }
                )

                If .HasError Then
                    Errors.AddError(.Error)
                    ' The early return stops the code from reading .Data from a failed response.
                    Return
                End If

                ' Copies the id returned by the service into the UI object, so the target carries
                ' the new folder's identity.
                InnerTarget.Id = .Data.Value
            End With
        End Sub

        Protected Overrides Sub MapToDto(uio As ExplorerFolderUIO, dto As ExplorerFolderDTO)
            Dim currentForm = uio.Form

            MyBase.MapToDto(uio, dto)

            ' Runs after the base mapping, so this FormMappings result replaces any Form value the
            ' base copy set.
            dto.Form = FormMappings.UioToDto(uio.Form)
        End Sub

        Protected Overrides Sub MapToUio(dto As ExplorerFolderDTO, uio As ExplorerFolderUIO)
            MyBase.MapToUio(dto, uio)

            ' Same order as MapToDto: the converted form overwrites whatever the base mapping put
            ' in uio.Form.
            uio.Form = FormMappings.DtoToUio(dto.Form)
        End Sub
    End Class
End Namespace
