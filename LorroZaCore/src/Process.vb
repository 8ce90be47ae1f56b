Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports Sydatra.Core
Imports Sydatra.Core.Internals

''' <summary> Relates to a Process ID from the PROCESS table </summary>
<Auditable()> Public Class Process
  Inherits ElementBase(Of Process, Integer)

#Region " Properties "

  Private _entityType As EntityType
  Private _children As ProcessNodeCollection
  Private _status As ProcessStatusCollection

  ''' <summary> Children of this Process </summary>
  Public Overridable Property Children As ProcessNodeCollection
    Get
      Return _children
    End Get
    Protected Set(value As ProcessNodeCollection)
      _children = value
    End Set
  End Property
  ''' <summary> EntityType data </summary>
  <Auditable("entityTypeId")> Public Overridable Property EntityType As EntityType
    Get
      Return _entityType
    End Get
    Protected Set(value As EntityType)
      _entityType = value
    End Set
  End Property
  ''' <summary> Active process bit </summary>
  <Auditable()> Public Overridable Property IsActive As Boolean
  ''' <summary> Status of this Process </summary>
  Public Overridable Property Status As ProcessStatusCollection
    Get
      Return _status
    End Get
    Protected Set(value As ProcessStatusCollection)
      _status = value
    End Set
  End Property

#End Region

#Region " Constructors "

  ''' <summary>
  ''' The parameterless constructor also creates both collections, so Children and Status are
  ''' never Nothing on a new instance. IsActive starts as True.
  ''' </summary>
  Protected Sub New()
    _children = New ProcessNodeCollection(Me)
    _status = New ProcessStatusCollection(Me)
    IsActive = True
  End Sub

  Public Sub New(ByVal entType As EntityType, ByVal name As String, Optional ByVal desc As String = Nothing)
    MyBase.New(name, desc)
    _children = New ProcessNodeCollection(Me)
    _status = New ProcessStatusCollection(Me)
    IsActive = True
    Me.EntityType = entType
  End Sub

#End Region

#Region " Methods "

  ''' <summary> 
  ''' Return the count of entities currently associated with nodes or keys for this process. 
  ''' </summary>
  ''' <returns>entity count as a long integer</returns>
  Public Overridable Function EntityCount() As Long
    Dim q = CurrentSession.GetQuery("Process.EntityCount")
    q.SetInt32("id", Me.Id)
    Return q.UniqueResult(Of Long)
  End Function

  ''' <summary>
  ''' Return true if the specified child node is an allowed child node of this Process.
  ''' </summary>
  Public Overridable Function IsValidChild(ByVal child As ProcessNode) As Boolean
    ' Only keys may sit directly under a process. Stages and decisions have to be nested below a
    ' key.
    Return child.NodeClass.Equals("ProcessKey")
  End Function

  ''' <summary> 
  ''' Return the total number of nodes and keys for this process.
  ''' </summary>
  ''' <returns>number of nodes as a long integer</returns>
  Public Overridable Function NodeCount() As Long
    Dim q = CurrentSession.GetQuery("Process.NodeCount")
    q.SetInt32("id", Me.Id)
    Return q.UniqueResult(Of Long)
  End Function

#End Region

#Region " Shared Methods "

  ''' <summary>
  ''' A Nothing entity type is ignored. Each process is removed through its own Delete, one at a
  ''' time.
  ''' </summary>
  Public Shared Sub DeleteByEntityType(ByVal entType As EntityType)
    If entType IsNot Nothing Then
      For Each proc In Process.List(entType.Id)
        proc.Delete()
      Next
    End If
  End Sub

  ''' <summary>
  ''' Unlike DeleteByEntityType, this throws when entType is Nothing. It returns True when the
  ''' stored count is one or more.
  ''' </summary>
  Public Shared Function Exists(ByVal entType As EntityType) As Boolean
    Dim q = CurrentSession.GetQuery("Process.Exists")
    q.SetInt32("id", entType.Id)
    Return q.UniqueResult(Of Long) > 0
  End Function

  Public Shared Function List(ByVal entTypeID As Integer) As IList(Of Process)
    Dim q = CurrentSession.GetQuery("Process.List")
    q.SetInt32("id", entTypeID)
    Return q.List(Of Process)
  End Function

  ''' <summary>
  ''' Takes the same parameter as List. Which processes count as active is decided by the stored
  ''' query.
  ''' </summary>
  Public Shared Function ListActive(ByVal entTypeID As Integer) As IList(Of Process)
    Dim q = CurrentSession.GetQuery("Process.ListActive")
    q.SetInt32("id", entTypeID)
    Return q.List(Of Process)
  End Function

  ''' <summary>
  ''' Keys are read through the stored query on this process's Id, not taken from Children.
  ''' </summary>
  Public Overridable Function ListKeys() As IEnumerable(Of ProcessKey)
    Dim q = CurrentSession.GetQuery("Process.ListKeys")
    q.SetInt32("id", Me.Id)

    Return q.List(Of ProcessKey)
  End Function

#End Region

End Class
