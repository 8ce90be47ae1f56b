Imports System.Runtime.Serialization

Namespace Storage

    ''' <summary>
    ''' Represents a repository.
    ''' </summary>
    
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="Repository")>
    Public NotInheritable Class RepositoryDTO

        ''' <summary>
        ''' Gets or sets the full path to the repository.
        ''' </summary>

        <DataMember()>
        Public Property RootPath() As String

        ''' <summary>
        ''' Gets or sets the maximum files per container.
        ''' </summary>

        <DataMember()>
        Public Property FilesPerContainer() As Integer

        ''' <summary>
        ''' Gets or sets the maximum number of days a file should be
        ''' retained after being purged.
        ''' </summary>

        <DataMember()>
        Public Property RecoveryAgeDays() As Integer

    End Class

End Namespace
