' Ordered child list of a process node or of a Process that attaches and moves nodes and enforces
' the owner's IsValidChild rule. Add and both Move overloads change the list, re-point the node
' through SetParent and then call IterateNodes, so descendants' KeyId follows the new position.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports Sydatra.Core.Internals

Public NotInheritable Class ProcessNodeCollection
  Inherits ListCollection(Of ProcessNode, ProcessNode)

#Region " Properties "

  Protected Property Process As Core.Process

#End Region

#Region " Constructors "

  Protected Sub New()
    ' for Hibernate
  End Sub

  Friend Sub New(ByVal parent As ProcessNode)
    MyBase.New(parent)
  End Sub

  ''' <summary>
  ''' A collection built for a Process leaves the base Parent unset. Add treats Parent Is Nothing as
  ''' this top-level case and validates against Process.
  ''' </summary>
  Friend Sub New(ByVal process As Core.Process)
    Me.Process = process
  End Sub

#End Region

#Region " Methods "

  ''' <summary> 
  ''' Add an element to this collection.
  ''' </summary>
  Public Overloads Sub Add(ByVal item As ProcessNode)
    If item.Parent IsNot Nothing Then
      Throw New InvalidOperationException("The ProcessNode is already in a collection.")
    End If

    ' Validity follows the owner: a Process accepts keys, a key accepts stages and a stage accepts
    ' decisions.
    If Me.Parent Is Nothing Then
      If Not Me.Process.IsValidChild(item) Then
        Throw New InvalidOperationException("Invalid child relationship!")
      End If
    ElseIf Not Me.Parent.IsValidChild(item) Then
      Throw New InvalidOperationException("Invalid child relationship!")
    End If

    ' point to parent and retrieve the parent's root key, if any
    item.SetParent(Me.Parent)

    If Parent Is Nothing Then
      item.Process = Me.Process
    Else
      item.Process = Me.Parent.Process
    End If

    Items.Add(item)
    IterateNodes(item)
  End Sub

  ''' <summary>
  ''' Move the specified element in this collection to the destination collection.
  ''' </summary>
  Friend Sub Move(ByVal item As ProcessNode, ByVal dest As ProcessNode)
    If dest Is Nothing Then
      If Not item.Process.IsValidChild(item) Then
        Throw New InvalidOperationException("Invalid child relationship!")
      End If

      ' If Items.Remove returns False, the node was not in this collection and the move is
      ' skipped.
      If Items.Remove(item) Then
        item.Process.Children.Items.Add(item)
        item.SetParent(Nothing)
        IterateNodes(item)
      End If
    Else
      If Not dest.IsValidChild(item) Then
        Throw New InvalidOperationException("Invalid child relationship!")
      End If

      If Items.Remove(item) Then
        dest.Children.Items.Add(item)
        item.SetParent(dest)
        item.Process = dest.Process
        IterateNodes(item)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Move the specified element in this collection to the destination collection.
  ''' </summary>
  Friend Sub Move(ByVal item As ProcessNode, ByVal dest As ProcessNode, ByVal after As Boolean)
    Dim destColl As Core.ProcessNodeCollection = Nothing

    If dest.Parent Is Nothing Then
      If Not dest.Process.IsValidChild(item) Then
        Throw New InvalidOperationException("Invalid child relationship!")
      End If

      destColl = dest.Process.Children
    Else
      If Not dest.Parent.IsValidChild(item) Then
        Throw New InvalidOperationException("Invalid child relationship!")
      End If

      destColl = dest.Parent.Children
    End If

    If Items.Remove(item) Then
      ' The index is taken after removal. In one list [A,B,C], moving A after C gives IndexOf(C)=1
      ' and pos 2, so the list becomes [B,C,A].
      Dim pos = destColl.IndexOf(dest)
      If after Then
        pos += 1
      End If

      destColl.Items.Insert(pos, item)
      item.SetParent(dest.Parent)
      item.Process = dest.Process

      IterateNodes(item)
    End If
  End Sub

  ''' <summary>
  ''' Recursively re-sets each descendant's Parent to its actual parent so SetParent recomputes
  ''' KeyId. A stage moved to another key passes that key's id down to its decisions.
  ''' </summary>
  Private Sub IterateNodes(ByVal parent As ProcessNode)
    For Each child In parent.Children

      ' Point children to the parent
      child.SetParent(parent)

      IterateNodes(child)
    Next
  End Sub

#End Region

End Class
