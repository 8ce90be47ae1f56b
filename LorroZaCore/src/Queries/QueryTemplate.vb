Imports System.Threading
Imports System.Xml.Linq
Imports Sydatra.Core.Internals
Imports Sydatra.Data.Entities

Namespace Queries
  ''' <summary>
  ''' Represents saved settings for loading, editing, and running a Query.
  ''' </summary>
  Public Class QueryTemplate
    Inherits ElementWithCustomId(Of QueryTemplate, Integer)

    ''' <summary>
    ''' The name of the related entity, when applicable.
    ''' </summary>
    Public Const ENTITY As String = "entity"

    ''' <summary>
    ''' One lock guards both cached values. SyncLock is re-entrant on the same thread, so holding it
    ''' while loading does not block a nested call to IsExternalEnabled.
    ''' </summary>
    Private Shared ReadOnly Lock As New Object

    Private Shared External As Boolean?
    Private Shared EntityTemplateID As Integer?

#Region "Properties"
    Private _fileName As String
    ''' <summary>
    ''' Returns the name of the file containing this entity's definition.
    ''' </summary>
    Public Overridable Property FileName As String
      Get
        Return _fileName
      End Get
      Protected Set(ByVal value As String)
        _fileName = value
      End Set
    End Property

    Private _isCreatable As Boolean
    ''' <summary>
    ''' Returns whether new entities of this template can be created.
    ''' </summary>
    Public Overridable Property IsCreatable As Boolean
      Get
        Return _isCreatable
      End Get
      Protected Set(ByVal value As Boolean)
        _isCreatable = value
      End Set
    End Property

    Private _isFileBased As Boolean
    ''' <summary>
    ''' Returns whether this template is based on definitions from file.
    ''' </summary>
    Public Overridable Property IsFileBased As Boolean
      Get
        Return _isFileBased
      End Get
      Protected Set(ByVal value As Boolean)
        _isFileBased = value
      End Set
    End Property

    Private _IsBuiltIn As Boolean
    ''' <summary>
    ''' Returns whether the Query is a builtin feature.
    ''' </summary>
    Protected Overridable Property IsBuiltIn As Boolean
      Get
        Return _IsBuiltIn
      End Get
      Set(ByVal value As Boolean)
        _IsBuiltIn = value
      End Set
    End Property

    Private _IsExportable As Boolean
    ''' <summary>
    ''' Returns whether Views of this Query can be exported for bulk entry  of entities.
    ''' </summary>
    Protected Overridable Property IsExportable As Boolean
      Get
        Return _IsExportable
      End Get
      Set(ByVal value As Boolean)
        _IsExportable = value
      End Set
    End Property

    Private _Sequence As Integer
    ''' <summary>
    ''' Returns the sequence by which the query should be ordered.
    ''' </summary>
    Protected Overridable Property Sequence As Integer
      Get
        Return _Sequence
      End Get
      Set(ByVal value As Integer)
        _Sequence = value
      End Set
    End Property
#End Region

    Protected Sub New()
      ' Every instance starts with Sequence 999 until something assigns it.
      Sequence = 999
    End Sub

    ''' <summary>
    ''' Returns the ID of the Query Template representing an entity.
    ''' </summary>
    Public Overloads Shared Function GetEntityTemplateID() As Integer
      SyncLock Lock
        ' The first call loads the ENTITY template and caches its Id. Later calls return the
        ' cached value without loading again.
        If (Not EntityTemplateID.HasValue) Then EntityTemplateID = Load(ENTITY).Id
        Return EntityTemplateID.Value
      End SyncLock
    End Function

    Public Overloads Shared Function ListCreatable() As IEnumerable(Of QueryTemplate)
      Return GetQuery("QueryTemplate.ListCreatable").List(Of QueryTemplate)()
    End Function

    ''' <summary>
    ''' A relative path is resolved under Application.ConfigPath, and a file found there is used in
    ''' place of the built-in copy. When external templates are off, or no file exists,
    ''' Application.LoadDocument handles the path instead.
    ''' </summary>
    Friend Overloads Shared Function LoadDocument(ByVal path As String) As XDocument
      If (IsExternalEnabled()) Then
        If (Not IO.Path.IsPathRooted(path)) Then path = IO.Path.Combine(Application.ConfigPath, path)
        If (IO.File.Exists(path)) Then
          Return XDocument.Load(path)
        End If
      End If
      Return Application.LoadDocument(path)
    End Function

    Private Overloads Shared Function IsExternalEnabled() As Boolean
      SyncLock Lock
        If (Not External.HasValue) Then
          ' The setting is read once and cached for the life of the process, so a later change
          ' takes effect only after a restart. The default is False.
          External = AppSettings.GetBoolean("Query.Template.External", False)
        End If
        Return External.Value
      End SyncLock
    End Function
  End Class
End Namespace
