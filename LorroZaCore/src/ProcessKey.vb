Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports Sydatra.Core
Imports Sydatra.Core.Internals

''' <summary> Relates to PROCESS_KEYS and PROCESS_NODES tables </summary>
<Auditable("AuditProcessNode")> Public Class ProcessKey
  Inherits ProcessNode

#Region " Properties "

  Private _hiddenFolders As ProcessKeyFolderCollection

  Public Overridable Property HiddenFolders As ProcessKeyFolderCollection
    Get
      Return _hiddenFolders
    End Get
    Protected Friend Set(value As ProcessKeyFolderCollection)
      _hiddenFolders = value
    End Set
  End Property

  ''' <summary> Return the node class name for this element </summary>
  <Auditable()> Public Overrides ReadOnly Property NodeClass() As String
    Get
      Return "ProcessKey"
    End Get
  End Property

#End Region

#Region " Constructors "

  Protected Sub New()
    ' DirectCast only narrows Me for the collection constructor. HiddenFolders exists from
    ' construction on.
    _hiddenFolders = New ProcessKeyFolderCollection(DirectCast(Me, ProcessKey))
  End Sub

  Public Sub New(ByVal name As String, Optional ByVal desc As String = Nothing)
    MyBase.New(name, desc)
    _hiddenFolders = New ProcessKeyFolderCollection(DirectCast(Me, ProcessKey))
  End Sub

#End Region

#Region " Methods "

  ''' <summary> Returns itself </summary>
  Public Overrides Function GetKey() As ProcessKey
    ' Because a key returns itself, SetParent stores Nothing in KeyId for a key.
    Return Me
  End Function

  ''' <summary> Return ProcessStage </summary>
  Public Overrides Function GetStage() As ProcessStage
    ' A key sits above stages and has no stage of its own, so callers must handle Nothing.
    Return Nothing
  End Function

  ''' <summary> List of valid child classes </summary>
  Public Overrides Function IsValidChild(ByVal child As ProcessNode) As Boolean
    ' Keys accept only stages as direct children.
    Return child.NodeClass.Equals("ProcessStage")
  End Function

  ''' <summary> Return the list of valid child stages </summary>
  Public Overridable Function ListStages() As IEnumerable(Of ProcessStage)
    ' Stages are read through the stored query on this key's Id, not from Children.
    Dim q = CurrentSession.GetQuery("ProcessKey.ListStages")
    q.SetInt32("id", Me.Id)

    Return q.List(Of ProcessStage)
  End Function

#End Region

#Region " Shared Methods "

  Public Overloads Shared Function Load(ByVal id As Integer) As ProcessKey
    Return CurrentSession.Load(Of ProcessKey)(id)
  End Function

  ''' <summary>
  ''' Looks the key up by its custom identifier string instead of the numeric Id.
  ''' </summary>
  Public Overloads Shared Function Load(ByVal customId As String) As ProcessKey
    Return CustomX.Load(Of ProcessKey)(customId)
  End Function

#End Region

End Class
