' Sets out the resource-file contract. Files are added, loaded by Guid or by path, and have their
' metadata read and written separately. Text files have their own add, load and save operations.
' Both add operations take a DuplicateFileMode and return the new file's Guid as a nullable value.
Imports Sydatra.Services
Imports System.IO

Namespace Resources

   <ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IResourceFileService

      Enum [Error]
         DuplicateFile
         InvalidDescription
         InvalidName
         FileNotFound
         FolderNotFound
         PathRequired
      End Enum

      <ServiceModel.OperationContract>
      Function AddFile(file As AddFileDTO, mode As DuplicateFileMode) As ServiceResponse(Of Guid?)

      <ServiceModel.OperationContract>
      Function LoadFile(fileID As Guid) As ServiceResponse(Of LoadFileDTO)

      ''' <summary>
      ''' WCF needs every operation name in a contract to be unique, so this overload of LoadFile is
      ''' exposed as LoadFileByPath.
      ''' </summary>
      <ServiceModel.OperationContract(Name:="LoadFileByPath")>
      Function LoadFile(path As String) As ServiceResponse(Of LoadFileDTO)

      <ServiceModel.OperationContract>
      Function LoadFileMetadata(fileID As Guid) As ServiceResponse(Of FileMetadataDTO)

      <ServiceModel.OperationContract>
      Function SaveFileMetadata(file As FileMetadataDTO) As ServiceResponse

      <ServiceModel.OperationContract>
      Function AddTextFile(file As AddTextFileDTO, mode As DuplicateFileMode) As ServiceResponse(Of Guid?)

      <ServiceModel.OperationContract>
      Function LoadTextFile(fileID As Guid) As ServiceResponse(Of LoadTextFileDTO)

      <ServiceModel.OperationContract>
      Function SaveTextFile(file As SaveTextFileDTO) As ServiceResponse

   End Interface

   ''' <summary>
   ''' Fail is 0, so a DuplicateFileMode that is never set means Fail; Ignore and Overwrite equal
   ''' Skip (1) and Replace (2).
   ''' </summary>
   Public Enum DuplicateFileMode
      Fail
      Skip
      Replace
      ' Other names that the callers use.
      Ignore = Skip
      Overwrite = Replace
   End Enum

End Namespace
