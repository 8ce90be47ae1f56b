Imports System.Runtime.Serialization

Namespace Storage

    ''' <summary>
    ''' Represents a request to replace the content of a file.
    ''' </summary>
    
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class ReplaceRequest

        ''' <summary>
        ''' Gets or sets the ID of the file whose content is to be replaced.
        ''' </summary>

        <DataMember()>
        Public Property FileID() As Integer

        ''' <summary>
        ''' Gets or sets the name of the file.
        ''' </summary>

        <DataMember()>
        Public Property FileName() As String

        ''' <summary>
        ''' Gets or sets the path to the import file.
        ''' </summary>

        <DataMember()>
        Public Property FilePath() As String

    End Class

End Namespace
