Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents a collection of entity properties.
  ''' </summary>
  ''' 
  <CollectionDataContract(Namespace := "http://schemas.vendor.example/v5.3.0/services", ItemName := "Property", KeyName := "Key", ValueName := "Value")> _
  <KnownType(GetType(List(Of AncestorDTO)))>
  Public NotInheritable Class EntityProperties
    Inherits Dictionary(Of String, Object)

#Region " Shared "

    ''' <summary>
    ''' Represents the ID of an entity.
    ''' </summary>
    ''' 
    Public Const [ID] As String = "ID"

    ''' <summary>
    ''' Represents the date and time an entity was created.
    ''' </summary>
    ''' 
    Public Const [CreatedDate] As String = "CreatedDate"

    ''' <summary>
    ''' Represents the user that created an entity.
    ''' </summary>
    ''' 
    Public Const [CreatedBy] As String = "CreatedBy"

    ''' <summary>
    ''' Represents an entity's ancestors.
    ''' </summary>
    ''' 
    Public Const [Ancestors] As String = "Ancestors"

    ''' <summary>
    ''' Represents the ID of a process.
    ''' </summary>
    ''' 
    Public Const [Process] As String = "Process"

    ''' <summary>
    ''' Represents a process's key.
    ''' </summary>
    ''' 
    Public Const [ProcessKey] As String = "ProcessKey"

    ''' <summary>
    ''' Represents a process's key's icon.
    ''' </summary>
    ''' 
    Public Const [ProcessKeyIcon] As String = "ProcessKeyIcon"

    ''' <summary>
    ''' Represents a process's stage.
    ''' </summary>
    ''' 
    Public Const [ProcessStage] As String = "ProcessStage"

    ''' <summary>
    ''' Represents a process's stage's icon.
    ''' </summary>
    ''' 
    Public Const [ProcessStageIcon] As String = "ProcessStageIcon"

    ''' <summary>
    ''' Represents a process's status.
    ''' </summary>
    ''' 
    Public Const [ProcessStatus] As String = "ProcessStatus"

    ''' <summary>
    ''' Represents a process's status's icon.
    ''' </summary>
    ''' 
    Public Const [ProcessStatusIcon] As String = "ProcessStatusIcon"

    ''' <summary>
    ''' The size of an entity's file.
    ''' </summary>
    Public Const [FileSize] As String = "FileSize"

    ''' <summary>
    ''' The type of an entity's file.
    ''' </summary>
    Public Const [FileType] As String = "FileType"

    ''' <summary>
    ''' The MIME type of an entity's file.
    ''' </summary>
    Public Const [MimeType] As String = "MimeType"

#End Region

  End Class

End Namespace
