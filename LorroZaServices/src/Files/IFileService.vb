Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks
Namespace Files

  ''' <summary>
  ''' Changing this namespace changes the contract's XML namespace, and existing clients stop
  ''' matching.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IFileService

    ''' <summary>
    ''' The members are unnumbered, so FileNotFound is 0, the default of the type, and
    ''' FileNotAccessible is 1.
    ''' </summary>
    Enum [Error]
      FileNotFound
      FileNotAccessible
    End Enum

    ''' <summary>
    ''' Exports one file.
    ''' </summary>
    ''' <remarks>
    ''' Since only one file is exported at a time, the export process occurs immediately; there are no export jobs or counts.
    ''' </remarks>
    <OperationContract()>
    Function ExportFile(fileID As Integer) As ServiceResponse(Of ExportResponse)

    ''' <summary>
    ''' Retrieves the entity type identifier of the File entity.
    ''' </summary>
    <OperationContract()>
    Function GetEntityTypeID() As ServiceResponse(Of Integer?)

    ''' <summary>
    ''' Gets arbitrary file information for a list of files.
    ''' </summary>
    <OperationContract()>
    Function GetFileInfo(req As FileInfoRequest) As ServiceResponse(Of FileInfoCollection)

    ''' <summary>
    ''' Gets the file type from an extension.
    ''' </summary>
    <OperationContract()>
    Function GetFileType(ext As String) As ServiceResponse(Of FileTypeDTO)

    ''' <summary>
    ''' Copies (moves) the specified file collection to the destination folder.
    ''' </summary>
    <OperationContract()>
    Function MoveFiles(req As MoveFilesRequest) As ServiceResponse(Of TaskDTO)

  End Interface
End Namespace
