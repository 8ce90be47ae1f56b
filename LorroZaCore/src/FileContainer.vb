' Audited entity for one subdirectory of a FileRepository. Each new container gets a GUID
' directory name, and RepositoryPath joins the repository's RootPath with that name.
' File.RepositoryPath then adds the file's own GUID name, which gives the full path RootPath,
' container name, file name.
Imports System.IO
Imports Sydatra.Core.Audit
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities

<Auditable()>
Public Class FileContainer
    Inherits AuditInfoBase(Of FileContainer, Integer)

#Region " Properties "

    Private _repository As FileRepository
    <Auditable("RepositoryId")>
    Public Overridable Property Repository As FileRepository
        Get
            Return _repository
        End Get
        Protected Set(value As FileRepository)
            _repository = value
        End Set
    End Property

    Private _repositoryName As String
    <Auditable()>
    Public Overridable Property RepositoryName As String
        Get
            Return _repositoryName
        End Get
        Protected Set(value As String)
            _repositoryName = value
        End Set
    End Property

    Public Overridable ReadOnly Property RepositoryPath As String
        Get
            Return Path.Combine(Repository.RootPath, RepositoryName)
        End Get
    End Property

#End Region

#Region " Constructors "

    Protected Sub New()
    End Sub

    Friend Sub New(repo As FileRepository)

        Me.Repository = repo
        Me.RepositoryName = Guid.NewGuid.ToString

    End Sub

#End Region

End Class
