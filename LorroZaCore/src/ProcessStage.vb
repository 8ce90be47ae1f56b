Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports Sydatra.Core
Imports Sydatra.Core.Internals

''' <summary> Relates to PROCESS_NODES and PROCESS_KEYS tables </summary>
<Auditable("AuditProcessNode")> Public Class ProcessStage
  Inherits ProcessNode

#Region " Properties "

  ''' <summary> Returns valid class from PPROCESS_NODES table </summary>
  <Auditable()> Public Overrides ReadOnly Property NodeClass() As String
    Get
      Return "ProcessStage"
    End Get
  End Property

#End Region

#Region " Constructors "

  Protected Sub New()
  End Sub

  Public Sub New(ByVal name As String, Optional ByVal desc As String = Nothing)
    MyBase.New(name, desc)
  End Sub

#End Region

#Region " Methods "

  ''' <summary> Returns its parent's API call </summary>
  Public Overrides Function GetKey() As ProcessKey
    ' A stage finds its key through its parent. A stage without a parent returns Nothing.
    If Me.Parent IsNot Nothing Then
      Return Me.Parent.GetKey()
    End If
    Return Nothing
  End Function

  ''' <summary> Returns itself </summary>
  Public Overrides Function GetStage() As ProcessStage
    ' Decisions below resolve their stage by walking up to this node.
    Return Me
  End Function

  ''' <summary>
  ''' Valid child class from PROCESS_NODES table for Stage
  ''' </summary>
  Public Overrides Function IsValidChild(ByVal child As ProcessNode) As Boolean
    ' Stages accept only decisions as direct children.
    Return child.NodeClass.Equals("ProcessDecision")
  End Function

  ''' <summary>
  ''' Returns a list of all valid child Decision nodes
  ''' </summary>
  Public Overridable Function ListDecisions() As IEnumerable(Of ProcessDecision)
    ' Decisions are read through the stored query on this stage's Id, not from Children.
    Dim q = CurrentSession.GetQuery("ProcessStage.ListDecisions")
    q.SetInt32("id", Me.Id)

    Return q.List(Of ProcessDecision)
  End Function

#End Region

#Region " Shared Methods "

  Public Overloads Shared Function Load(ByVal id As Integer) As ProcessStage
    Return CurrentSession.Load(Of ProcessStage)(id)
  End Function

  ''' <summary>
  ''' Looks the stage up by its custom identifier string instead of the numeric Id.
  ''' </summary>
  Public Overloads Shared Function Load(ByVal customId As String) As ProcessStage
    Return CustomX.Load(Of ProcessStage)(customId)
  End Function

#End Region

End Class
