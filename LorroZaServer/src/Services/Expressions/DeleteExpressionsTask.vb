' Deletes a batch of named expressions as a service task. Run builds the task and, unless the
' request is confirmed, first refuses when any expression is still referenced by explorer folders
' or process decisions. It then passes DeleteTask to RunTask and returns a DTO carrying the task
' id. The deletion runs inside one session and transaction, advancing one progress step per id.
#Region " Imports "



Imports Sydatra
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Services.Tasks
Imports Sydatra.Server.Services.Tasks

Imports LorroZa.Core
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Explorer
Imports LorroZa.Services.Expressions
Imports LorroZa.Core.Expressions
Imports LorroZa.Core.Tags
Imports Sydatra.Server.Services


#End Region

Namespace Services.Expressions

  Friend NotInheritable Class DeleteExpressionsTask

    Inherits ServiceTask


    Private ReadOnly Request As DeleteRequest


    Private Sub New(req As DeleteRequest)
        Me.Request = req
    End Sub


    Friend Shared Function Run(req As DeleteRequest) As TaskDTO

      Dim task As New DeleteExpressionsTask(req)
      ' CheckReferences throws before RunTask, so an unconfirmed request with referenced
      ' expressions starts no task at all.
      If Not req.Confirmed Then task.CheckReferences()
      task.RunTask(AddressOf task.DeleteTask, Nothing)

      Return New TaskDTO(task.Id)

    End Function


    Private Sub CheckReferences()

      Dim names As New List(Of String)

      For Each id As Guid In Me.Request.ExpressionIDs

        If ExplorerFolder.IsExpressionReferenced(id) OrElse _
           ProcessDecision.IsExpressionReferenced(id) Then

          ' A referenced id whose expression no longer loads adds no name, so it does not block
          ' the deletion.
          Dim ex = NamedExpression.Load(id)
          If ex IsNot Nothing Then names.Add(ex.Name)

        End If

      Next

      If names.Count > 0 Then

        Throw New ServiceException(ErrorCodes.TaskFailure, _
         "One or more of the Expressions is currently in use.") _
          .AddTag("Expressions", String.Join(", ", names))

      End If

    End Sub


    Private Sub DeleteTask(state As Object)

      Using New CoreSession()
        Using New CoreTransaction()

          DeleteTask()

        End Using
      End Using

    End Sub


    Private Sub DeleteTask()

      ' One step per requested id, including ids that fail to load, so progress still reaches the
      ' total.
      AddSteps(Me.Request.ExpressionIDs.Count)

      For Each id As Guid In Me.Request.ExpressionIDs

        DeleteExpression(id)

        NextStep(1)

      Next

    End Sub


    Private Sub DeleteExpression(id As Guid)

      Dim ex = NamedExpression.Load(id)

      ' Missing expressions are skipped without any message, though DeleteTask still advances
      ' their step.
      If ex IsNot Nothing Then

        AddInfo("Deleting '{0}' ...", ex.Name)
        SetAction("Deleting '{0}' ...", ex.Name)

        'remove from referring objects
        ExplorerFolder.ClearExpressionReferences(ex.Id)
        ProcessDecision.ClearExpressionReferences(ex.Id)

        'remove from resolvers
        TagReferenceCache.Instance.ClearReferencesFromExpression(ex.Id)

        ex.Delete()

      End If


    End Sub


  End Class


End Namespace
