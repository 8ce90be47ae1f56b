Imports System.IO
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities


Namespace Files

   ''' <summary>
   ''' Groups files under one repository subfolder, whose name is a GUID.
   ''' </summary>
   <Auditable()> Public Class FileContainer
      Inherits AuditInfoBase(Of FileContainer, Integer)

#Region " Properties "

      Private _repository As FileRepository
      Private _repositoryName As String

      <Auditable("RepositoryId")> _
      Public Overridable Property Repository() As FileRepository
         Get
            Return _repository
         End Get
         Protected Set(ByVal value As FileRepository)
            _repository = value
         End Set
      End Property

      <Auditable()>
      Public Overridable Property RepositoryName() As String
         Get
            Return _repositoryName
         End Get
         Protected Set(ByVal value As String)
            _repositoryName = value
         End Set
      End Property

      ''' <summary>Gets the path of the container.</summary>
      ''' <value>A string indicating the path of the container.</value>
      Public Overridable ReadOnly Property RepositoryPath() As String
         Get
            ' Root path plus the container's GUID name, e.g. root\<guid>. The repository must be
            ' set.
            Return Path.Combine(Me.Repository.RootPath, Me.RepositoryName)
         End Get
      End Property

#End Region

#Region " Constructors/Factory "

      ''' <summary>Creates a new <see cref="FileContainer"></see></summary>
      Protected Sub New()
         MyBase.New()
      End Sub

      ''' <summary>Creates a new <see cref="FileContainer" /> instance.</summary>
      ''' <param name="repo">The repository where the container is being created.</param>
      Friend Sub New(repo As FileRepository)
         ' Chains to the protected constructor, then gives the container a new GUID name so
         ' containers in the same repository get distinct folders.
         Me.New()
         Me.Repository = repo
         Me.RepositoryName = Guid.NewGuid.ToString
      End Sub

#End Region

   End Class

End Namespace
