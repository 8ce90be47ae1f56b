' Gathers an entity's current process into anonymous objects for the client: the process, key,
' stage and status, the keys under the process, and each available decision with where it leads.
' Without an assigned process, only the lowercase entity type name is set and the lists stay
' empty.
Imports LorroZa.Core

Public Class ProcessManagerData
    Sub New(entity As Core.EntityBase)
        CurrentProcess = entity.Process

        EntityTypeName = entity.Type.Name.ToLower

        If CurrentProcess IsNot Nothing Then

            For Each key As Core.Processes.ProcessKey In CurrentProcess.Process.Children
                Keys.Add(New With {.Id = key.Id, .Icon = key.Icon, .Name = key.Name})
            Next

            For Each decision In CurrentProcess.GetDecisions
                Decisions.Add(New With {.Id = decision.Id, .Icon = decision.Icon, .Name = decision.Name, .Description = decision.Description,
                                        .NextStageInfo = GetNextStageInfo(decision), .NextStatusInfo = GetNextStatusInfo(decision)})
            Next

            ' Process and stage use fixed icon file names, while key and status carry their own
            ' icons.
            Process = New With {.Id = CurrentProcess.Process.Id, .Icon = "GEARS.PNG", .Name = CurrentProcess.Process.Name, .Description = CurrentProcess.Process.Description}
            Key = New With {.Id = CurrentProcess.Key.Id, .Icon = CurrentProcess.Key.Icon, .Name = CurrentProcess.Key.Name, .Description = CurrentProcess.Key.Description}
            Stage = New With {.Id = CurrentProcess.Stage.Id, .Icon = "GEAR.PNG", .Name = CurrentProcess.Stage.Name, .Description = CurrentProcess.Stage.Description}
            Status = New With {.Id = CurrentProcess.Status.Id, .Icon = CurrentProcess.Status.Icon, .Name = CurrentProcess.Status.Name, .Description = CurrentProcess.Status.Description}

        End If

    End Sub

    Public Property EntityTypeName As String = String.Empty

    ''' <summary>
    ''' Both lists start empty and are filled only in the constructor.
    ''' </summary>
    Public Property Keys As New List(Of Object)
    Public Property Decisions As New List(Of Object)
    Public Property Process As Object
    Public Property Key As Object
    Public Property Status As Object
    Public Property Stage As Object

    Private Property CurrentProcess As Core.EntityProcess

    Private Function GetNextStageInfo(decision As Core.Processes.ProcessDecision) As Object

        Dim nextStage = decision.StageOnExecute
        ' Stays Nothing when the decision moves to no stage, so the client gets a null next stage.
        Dim result As Object = Nothing

        If nextStage IsNot Nothing Then
            result = New With {.Id = nextStage.Id, .Icon = nextStage.GetKey.Icon, .Name = nextStage.Name}
        End If

        Return result
    End Function

    Private Function GetNextStatusInfo(decision As Core.Processes.ProcessDecision) As Object

        Dim nextStatus = decision.StatusOnExecute

        ' A decision that sets no status keeps the current one, so that status is reported as the
        ' next.
        If IsNothing(nextStatus) Then nextStatus = CurrentProcess.Status

        Return New With {.Id = nextStatus.Id, .Icon = nextStatus.Icon, .Name = nextStatus.Name}

    End Function


End Class
