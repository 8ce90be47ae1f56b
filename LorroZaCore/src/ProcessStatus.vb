Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports Sydatra.Core
Imports Sydatra.Core.Internals

''' <summary> Relates to PROCESS_STATUS table </summary>
<Auditable()> Public Class ProcessStatus
  Inherits ElementWithCustomId(Of ProcessStatus, Integer)

#Region " Properties "

  Private _icon As String
  Private _process As Process

  ''' <summary> ProcessStatus's parent Process </summary>
  <Auditable("ProcessId")> Public Overridable Property Process As Process
    Get
      Return _process
    End Get
    Protected Set(value As Process)
      _process = value
    End Set
  End Property
  ''' <summary> ProcessStatus's icon </summary>
  <Auditable()> Public Overridable Property Icon() As String
    Get
      ' As with node icons, blank values become Nothing in both directions.
      If String.IsNullOrWhiteSpace(_icon) Then
        Return Nothing
      Else
        Return _icon
      End If
    End Get
    Set(ByVal value As String)
      If String.IsNullOrWhiteSpace(value) Then
        _icon = Nothing
      Else
        _icon = value
      End If
    End Set
  End Property

#End Region

#Region " Constructors "

  Protected Sub New()
  End Sub

  ''' <summary>
  ''' This constructor is Friend, so statuses are created through ProcessStatusCollection.Add,
  ''' which supplies the owning process. The description is always Nothing here.
  ''' </summary>
  Friend Sub New(ByVal process As Process, ByVal name As String, ByVal icon As String)
    MyBase.New(name, Nothing)
    Me.Process = process
    Me.Icon = icon
  End Sub

#End Region

#Region " Methods "

  ''' <summary>
  ''' Return the count of decisions linked to this status.
  ''' </summary>
  ''' <returns>count as long integer</returns>
  Public Overridable Function DecisionCount() As Long
    Dim q = CurrentSession.GetQuery("ProcessStatus.DecisionCount")
    q.SetInt32("id", Me.Id)
    Return q.UniqueResult(Of Long)
  End Function

  Public Overridable Function DecisionList() As IList(Of ProcessDecision)
    Dim q = CurrentSession.GetQuery("ProcessStatus.DecisionList")
    q.SetInt32("id", Me.Id)

    Return q.List(Of ProcessDecision)()
  End Function

  ''' <summary>
  ''' Return the count of entities currently set with this status.
  ''' </summary>
  ''' <returns>count as long integer</returns>
  Public Overridable Function EntityCount() As Long
    Dim q = CurrentSession.GetQuery("ProcessStatus.EntityCount")
    q.SetInt32("id", Me.Id)
    Return q.UniqueResult(Of Long)
  End Function

  ''' <summary>
  ''' Delete status if it is unused.
  ''' </summary>
  ''' <remarks>A used status must be deleted by updating the database directly.</remarks>
  Public Overrides Sub Delete()
    ' Removal goes through the owning process's Status collection, so Process must be set. The
    ' base Delete runs only when that collection returns False.
    If Not Me.Process.Status.Delete(Me) Then
      MyBase.Delete()
    End If
  End Sub

#End Region

End Class
