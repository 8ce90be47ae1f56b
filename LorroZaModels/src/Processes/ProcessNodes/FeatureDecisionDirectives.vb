' Edits what a process decision does when it is executed: the stage to move to and the status to
' set. Populate copies the target's current stage and status into nullable ids. The client picks
' new values from the list built by GetStatusList. Save loads the chosen records back onto the
' target and clears either one whose id is empty. MeetsLoadConditions limits the feature to
' ProcessDecision targets.
Imports System.Web.Script.Serialization
Imports LorroZa.Models.Common
Imports Newtonsoft.Json
Imports LorroZa.Core
Imports Sydatra.Core
Imports Sydatra.Core.Internals
Imports LorroZa.Web


Namespace Processes.ProcessNodes
Public Class FeatureDecisionDirectives
    Inherits Feature(Of ProcessDecision)

#Region "Private Methods"

    ' Get a list of available Decision Statuses to populate a DropDown List with
    Private Function GetStatusList() As List(Of Object)
        ' Item1 to Item3 are the name, icon and status id. The first entry has Nothing as its id;
        ' if the client sends that back as StatusOnExecute, Save clears the target's status.
        Dim statusList = New List(Of Object)

        ' Add "No Change" to the list
        statusList.Add(New With {.Item1 = "No Change", .Item2 = "FLAG_WHITE.PNG", .Item3 = Nothing})

        ' Loop thru each Status in the Process
        For Each status In CType(Target, ProcessNode).Process.Status

            statusList.Add(New With {
                .Item1 = status.Name,
                .Item2 = status.Icon,
                .Item3 = status.Id
            })

        Next

        ' return the list
        Return statusList
    End Function

#End Region

#Region "Overridden Methods"

    Public Overrides Sub Populate()
        ' The ids start as Nothing, so a decision with no stage or status leaves the matching id
        ' empty and Save keeps it cleared; Save reads only the ids, never StageOnExecuteName.
        If Target.StageOnExecute IsNot Nothing Then
            StageOnExecute = Target.StageOnExecute.Id
            StageOnExecuteName = Target.StageOnExecute.Name
        End If

        If Target.StatusOnExecute IsNot Nothing Then
            StatusOnExecute = Target.StatusOnExecute.Id
        End If
    End Sub

    Public Overrides Function MeetsLoadConditions() As Boolean
        Return TypeOf Target Is ProcessDecision
    End Function

    Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)() From {
            {"processId", CType(Target, ProcessNode).Process.Id},
            {"statusList", GetStatusList()}
        }
    End Function

    Public Overrides Sub Save()
        If StageOnExecute.HasValue Then
            Target.StageOnExecute = ProcessStage.Load(StageOnExecute.Value)
        Else
            Target.StageOnExecute = Nothing
        End If

        If StatusOnExecute.HasValue Then
            Target.StatusOnExecute = PersistableBase(Of ProcessStatus, Integer).Load(StatusOnExecute.Value)
        Else
            Target.StatusOnExecute = Nothing
        End If
    End Sub

#End Region

#Region "Properties"

    Private _StageOnExecute As Integer?
    Public Property StageOnExecute As Integer?
        Get
            Return _StageOnExecute
        End Get
        Set(value As Integer?)
            _StageOnExecute = value
        End Set
    End Property

    Private _StageOnExecuteName As String
    Public Property StageOnExecuteName As String
        Get
            Return _StageOnExecuteName
        End Get
        Set(value As String)
            _StageOnExecuteName = value
        End Set
    End Property

    Private _StatusOnExecute As Integer?
    Public Property StatusOnExecute As Integer?
        Get
            Return _StatusOnExecute
        End Get
        Set(value As Integer?)
            _StatusOnExecute = value
        End Set
    End Property

#End Region

End Class
End Namespace
