Option Strict On
Option Explicit On


Imports Sydatra.Core
Imports Sydatra.Core.Internals

''' <summary> Relates to PROCESS_NODES and PROCESS_KEYS tables </summary>
<Auditable("AuditProcessNode")> Public Class ProcessDecision
  Inherits ProcessNode

#Region " Properties "

  ''' <summary> Returns valid class from PROCESS_NODES table </summary>
  <Auditable()> Public Overrides ReadOnly Property NodeClass() As String
    Get
      ' IsValidChild and GetDecisionIds compare against this exact string, so it must match
      ' those literals.
      Return "ProcessDecision"
    End Get
  End Property
  ''' <summary> Stage to which Decision executes on </summary>
  <Auditable("StageId")> Public Overridable Property StageOnExecute As ProcessStage
  ''' <summary> Status this decision will execute on </summary>
  <Auditable("StatusId")> Public Overridable Property StatusOnExecute As ProcessStatus
  ''' <summary> The expression that will determine if this decision will execute </summary>
  <Auditable("ExpressionID")> Public Overridable Property Expression As Tags.NamedExpression
  ''' <summary> Property intended to hide result of decision node in the checklist. </summary>
  <Auditable()> Public Overridable Property IsHidden As Boolean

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
    ' Key and stage are both reached through the parent chain. A decision with no parent has
    ' neither.
    If Me.Parent IsNot Nothing Then
      Return Me.Parent.GetKey()
    End If
    Return Nothing
  End Function

  ''' <summary> Returns its parent's API call </summary>
  Public Overrides Function GetStage() As ProcessStage
    If Me.Parent IsNot Nothing Then
      Return Me.Parent.GetStage()
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Valid child class from PROCESS_NODES table for Decision
  ''' </summary>
  Public Overrides Function IsValidChild(ByVal child As ProcessNode) As Boolean
    ' Decisions are leaves, so any Add or Move that places a node under one throws.
    Return False
  End Function

#End Region

#Region " Shared Methods "

  ''' <summary>
  ''' Runs as a single update statement through the stored query, not through loaded
  ''' ProcessDecision objects.
  ''' </summary>
  Public Shared Sub ClearExpressionReferences(ByVal expID As Guid)
    Dim q = CurrentSession.GetQuery("ProcessDecision.ClearExpressionReferences")
    q.SetGuid("exp", expID)
    q.ExecuteUpdate()
  End Sub

  Public Shared Function IsExpressionReferenced(ByVal expID As Guid) As Boolean
    Dim q = CurrentSession.GetQuery("ProcessDecision.IsExpressionReferenced")
    q.SetGuid("exp", expID)
    ' The result is read as an Integer and compared with exactly 1, unlike the Long counts used
    ' elsewhere.
    Return q.UniqueResult(Of Integer) = 1I
  End Function

  Public Overloads Shared Function Load(ByVal id As Integer) As ProcessDecision
    Return CurrentSession.Load(Of ProcessDecision)(id)
  End Function

  Public Overloads Shared Function Load(ByVal customId As String) As ProcessDecision
    Return CustomX.Load(Of ProcessDecision)(customId)
  End Function

#End Region

End Class
