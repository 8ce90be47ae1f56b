' Abstract node in a process tree of keys, stages and decisions; each subclass supplies NodeClass,
' GetKey, GetStage and IsValidChild. A node sits either in its parent node's Children or, at top
' level, in its Process's Children. ProcessNodeCollection attaches and moves nodes and calls
' SetParent to keep Parent and KeyId in step. The count and list methods walk this subtree in
' memory for stage and decision ids and pass them to named queries on CurrentSession.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports Sydatra.Core
Imports Sydatra.Core.Internals

''' <summary> Relates to PROCESS_NODES and PROCESS_KEYS table </summary>
Public MustInherit Class ProcessNode
  Inherits ElementWithCustomId(Of ProcessNode, Integer)

#Region " Properties "

  Private _icon As String
  Private _process As Process
  Private _parent As ProcessNode
  Private _children As ProcessNodeCollection

  ''' <summary> Node Class name </summary>
  Public MustOverride ReadOnly Property NodeClass As String
  ''' <summary> Icon </summary>
  <Auditable()> Public Overridable Property Icon() As String
    Get
      ' Blank or whitespace-only icons are read and stored as Nothing, so callers see either a
      ' real value or Nothing.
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
  ''' <summary> Parent Process </summary>
  <Auditable("ProcessId")> Public Overridable Property Process As Process
    Get
      Return _process
    End Get
    Protected Friend Set(value As Process)
      _process = value
    End Set
  End Property
  ''' <summary> Parent Node of this Node </summary>
  <Auditable("ParentId")> Public Overridable Property Parent As ProcessNode
    Get
      Return _parent
    End Get
    Protected Set(value As ProcessNode)
      _parent = value
    End Set
  End Property
  ''' <summary> List of child nodes of this Node </summary>
  Public Overridable Property Children As ProcessNodeCollection
    Get
      Return _children
    End Get
    Protected Set(value As ProcessNodeCollection)
      _children = value
    End Set
  End Property
  ''' <summary> Key's ID that Node belongs to </summary>
  <Auditable()> Protected Overridable Property KeyId() As Integer?
  ''' <summary> Return the position this node holds in the parent collection </summary>
  <Auditable()> Protected Overridable Property Sequence() As Integer
    Get
      ' Position is derived, not stored: it is the index in the parent node's Children, else in
      ' the Process's Children, else -1. The setter discards its value.
      If Me.Parent IsNot Nothing Then
        Return Me.Parent.Children.IndexOf(Me)
      ElseIf Me.Process IsNot Nothing Then
        Return Me.Process.Children.IndexOf(Me)
      End If
      Return -1
    End Get
    Set(ByVal value As Integer)
    End Set
  End Property

#End Region

#Region " Constructors "

  Protected Sub New()
    _children = New ProcessNodeCollection(Me)
  End Sub

  Protected Sub New(ByVal name As String, Optional ByVal desc As String = Nothing)
    MyBase.New(name, desc)
    _children = New ProcessNodeCollection(Me)
  End Sub

#End Region

#Region " Methods "

  Public MustOverride Function GetKey() As ProcessKey

  Public MustOverride Function GetStage() As ProcessStage

  Public MustOverride Function IsValidChild(ByVal child As ProcessNode) As Boolean

  Public Overridable Function DecisionCount() As Long
    Dim stages = GetStageIds()
    ' Stage ids come from this node and all its descendants. With none there is nothing to count,
    ' so 0 is returned without a query.
    If stages.Count = 0 Then
      Return 0L
    End If

    Dim decisions = GetDecisionIds()
    If decisions.Count = 0 Then
      ' With no decisions in the subtree, a 0 is added so the didlist parameter is never given an
      ' empty array.
      decisions.Add(0)
    End If

    Dim q = CurrentSession.GetQuery("ProcessNode.DecisionCount")
    q.SetParameterList("sidlist", stages.ToArray())
    q.SetParameterList("didlist", decisions.ToArray())
    Return q.UniqueResult(Of Long)
  End Function

  Public Overridable Function DecisionList() As IList(Of ProcessDecision)
    Dim stages = GetStageIds()
    If stages.Count = 0 Then
      Return New List(Of ProcessDecision)()
    End If
    Dim decisions = GetDecisionIds()
    If decisions.Count = 0 Then
      decisions.Add(0)
    End If

    Dim q = CurrentSession.GetQuery("ProcessNode.DecisionList")
    q.SetParameterList("sidlist", stages.ToArray())
    q.SetParameterList("didlist", decisions.ToArray())
    Return q.List(Of ProcessDecision)()
  End Function

  ''' <summary>
  ''' The owner is asked to delete this node first: the parent's Children, or the Process's Children
  ''' for a top-level node. The base Delete runs only when that returns False or there is no owner.
  ''' </summary>
  Public Overrides Sub Delete()
    If Me.Parent Is Nothing Then
      If Me.Process Is Nothing Then
        MyBase.Delete()
      ElseIf Not Me.Process.Children.Delete(Me) Then
        MyBase.Delete()
      End If
    ElseIf Not Me.Parent.Children.Delete(Me) Then
      MyBase.Delete()
    End If
  End Sub

  ''' <summary> 
  ''' Return the count of entities currently associated with this node or this node's child nodes. 
  ''' </summary>
  ''' <returns>entity count as long integer</returns>
  Public Overridable Function EntityCount() As Long
    Dim stages = GetStageIds()
    If stages.Count = 0 Then
      Return 0L
    End If

    Dim q = CurrentSession.GetQuery("ProcessNode.EntityCount")
    ' Only stage ids feed the count, so a subtree with no stage, such as a lone decision, reports
    ' 0.
    q.SetParameterList("idlist", stages.ToArray())
    Return q.UniqueResult(Of Long)
  End Function

  ''' <summary> Move this node to the destination node as a child node </summary>
  Public Overridable Sub MoveTo(ByVal dst As ProcessNode)
    ' Nothing moves the node to the top level of its Process. Any other destination must not be
    ' this node or one of its descendants.
    If dst IsNot Nothing AndAlso Me.IsAncestorOf(dst) Then
      Throw New InvalidOperationException("Cannot move a node to itself or its descendants!")
    End If

    If Me.Parent Is Nothing Then
      Me.Process.Children.Move(Me, dst)
    Else
      Me.Parent.Children.Move(Me, dst)
    End If
  End Sub

  ''' <summary> 
  ''' Move this node to the destination node as a sibling node. 
  ''' dst cannot be a descendant of this element.
  ''' </summary>
  Public Overridable Sub MoveTo(ByVal dst As ProcessNode, ByVal after As Boolean)
    ' Here dst is required: Nothing makes IsAncestorOf throw ArgumentNullException.
    If Me.IsAncestorOf(dst) Then
      Throw New InvalidOperationException("Cannot move a node to itself or its descendants!")
    End If

    If Me.Parent Is Nothing Then
      Me.Process.Children.Move(Me, dst, after)
    Else
      Me.Parent.Children.Move(Me, dst, after)
    End If
  End Sub

  Protected Friend Overridable Sub SetParent(ByVal parent As ProcessNode)
    Me.Parent = parent
    Dim key = Me.GetKey()
    ' KeyId is found through GetKey after Parent is set, and a key returns itself and so gets
    ' Nothing. For a decision under a stage under key 7, KeyId becomes 7.
    If key IsNot Nothing AndAlso key IsNot Me Then
      Me.KeyId = key.Id
    Else
      Me.KeyId = Nothing
    End If
  End Sub

  Private Function GetDecisionIds() As IList(Of Integer)
    Dim idList = New List(Of Integer)()
    GetDecisionIds(idList)
    Return idList
  End Function

  ''' <summary>
  ''' Depth-first walk: it adds this node's id if it is a decision, then recurses into each child,
  ''' collecting ids in tree order.
  ''' </summary>
  Private Sub GetDecisionIds(ByVal idList As IList(Of Integer))
    If NodeClass.Equals("ProcessDecision") Then
      idList.Add(Me.Id)
    End If

    For Each child In Me.Children
      child.GetDecisionIds(idList)
    Next
  End Sub

  Private Function GetStageIds() As IList(Of Integer)
    Dim idlist = New List(Of Integer)()
    GetStageIds(idlist)
    Return idlist
  End Function

  Private Sub GetStageIds(ByVal idList As IList(Of Integer))
    If NodeClass.Equals("ProcessStage") Then
      idList.Add(Me.Id)
    End If

    For Each child In Me.Children
      child.GetStageIds(idList)
    Next
  End Sub

  Private Function IsAncestorOf(ByVal dst As ProcessNode) As Boolean
    If dst Is Nothing Then
      Throw New ArgumentNullException("dst")
    End If

    ' Climbs from dst through Parent links comparing Ids. Moving node 5 under C, where C's parent
    ' is B and B's parent is node 5, returns True. A dst equal to this node matches on the first
    ' pass.
    Do
      If Me.Id = dst.Id Then
        Return True
      End If

      dst = dst.Parent
    Loop While dst IsNot Nothing

    Return False
  End Function

#End Region

End Class
