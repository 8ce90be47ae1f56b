Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Files
Imports LorroZa.Server.Services.DocumentTypes
Imports LorroZa.Services.Files

Namespace Services.Files

	''' <summary>
	''' Service host for the file operations. Each operation wraps its result in a ServiceResponse
	''' and reports failure by throwing a ServiceException.
	''' </summary>
	Friend NotInheritable Class FileService
		Inherits ServiceHost(Of IFileService, FileService)
		Implements IFileService

#Region " Exports "

		''' <summary>
		''' Returns the file's name, repository path and MIME type rather than its content. A
		''' missing ID throws from LoadFile before any permission check is made.
		''' </summary>
		<SessionOperation> _
		Friend Function ExportFile(ByVal fileID As Integer) As ServiceResponse(Of ExportResponse) Implements IFileService.ExportFile

			Dim pFile As File = LoadFile(fileID)

			' Read permission is checked on the ACL of the file's parent, not on the file itself,
			' so access follows the containing entity.
			Dim canRead = pFile.GetParent().ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.Read, Nothing)
			If Not canRead Then
				Throw New ServiceException(IFileService.Error.FileNotAccessible, "You do not have premission to read this file.")
			End If

			Dim resp As New ExportResponse With { _
			   .FileName = pFile.FileName, _
			   .FilePath = pFile.RepositoryPath, _
			   .MimeType = pFile.FileType.MimeType _
			}

			Return New ServiceResponse(Of ExportResponse)(resp)

		End Function

		''' <summary>
		''' Wraps the Id of the entity type that File reports as a nullable Integer response.
		''' </summary>
		<SessionOperation> _
		Friend Function GetEntityTypeID() As ServiceResponse(Of Integer?) Implements IFileService.GetEntityTypeID

			Dim t As Core.EntityType = File.GetEntityType()
			Return New ServiceResponse(Of Integer?)(t.Id)

		End Function

#End Region

#Region " File Info "

		''' <summary>
		''' Builds one DTO per requested ID in request order, so duplicate IDs give duplicate
		''' entries. A single unknown ID throws from LoadFile and discards the whole list.
		''' </summary>
		<SessionOperation> _
		Friend Function GetFileInfo(ByVal req As FileInfoRequest) As ServiceResponse(Of FileInfoCollection) Implements IFileService.GetFileInfo

			Dim lst As New FileInfoCollection
			For Each id As Integer In req.FileIDs
				lst.Add(LoadFileInfo(id))
			Next

			Return New ServiceResponse(Of FileInfoCollection)(lst)

		End Function

		''' <summary>
		''' Turns a Nothing result from File.Load into a ServiceException tagged with the ID, so
		''' callers never receive Nothing.
		''' </summary>
		Private Shared Function LoadFile(fileID As Integer) As File
			Dim f As File = File.Load(fileID)
			If f Is Nothing Then
				Throw New ServiceException( _
				   0, _
				   "File not found." _
				   ).AddTag("ID", fileID)
			End If
			Return f
		End Function

		''' <summary>
		''' Copies the basic file fields and maps the file's document type through
		''' DocumentTypeService.Convert.
		''' </summary>
		Private Shared Function LoadFileInfo(fileID As Integer) As FileInfoDTO
			Dim f As File = LoadFile(fileID)
			Return New FileInfoDTO With { _
			   .ID = f.Id, _
			   .Name = f.Name, _
			   .Extension = f.Extension, _
			   .Size = f.FileSize, _
			   .DocumentType = DocumentTypeService.Convert(f.DocType) _
			}
		End Function

#End Region

#Region " File Type "

		<SessionOperation> _
		Friend Function GetFileType(ext As String) As ServiceResponse(Of FileTypeDTO) Implements IFileService.GetFileType

			Dim ftype As FileType = FileType.Load(ext)
			' An unregistered extension is not an error; the caller gets a generic DTO instead.
			If ftype Is Nothing Then
				Dim f As New FileTypeDTO With { _
				   .Extension = ext, _
				   .Name = ext.Substring(1).ToUpper() & " File", _
				   .Icon = "DOCUMENT.PNG", _
				   .MimeType = "application/octet-stream" _
				}
				Return New ServiceResponse(Of FileTypeDTO)(f)
			End If

			Dim i As New FileTypeDTO With { _
			   .Extension = ftype.Extension, _
			   .Name = ftype.Name, _
			   .Icon = ftype.Icon, _
			   .MimeType = ftype.MimeType}
			Return New ServiceResponse(Of FileTypeDTO)(i)

		End Function

#End Region

#Region " Move Files "

		''' <summary>
		''' Unlike the other operations this one only starts a MoveFilesTask and returns its task
		''' ID; per-file results are reported through that task's messages.
		''' </summary>
		<ServiceOperation> _
		Friend Function MoveFiles(ByVal req As MoveFilesRequest) As ServiceResponse(Of TaskDTO) Implements IFileService.MoveFiles

			Dim taskInfo As TaskDTO = MoveFilesTask.Run(req)
			Return New ServiceResponse(Of TaskDTO)(taskInfo)

		End Function

#End Region

	End Class

End Namespace
