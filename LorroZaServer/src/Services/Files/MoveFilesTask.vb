Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports Sydatra.Data
Imports Sydatra.Rules
Imports LorroZa.Core
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Files
Imports LorroZa.Services.Files
Imports LorroZa.Services.Rules

Namespace Services.Files

	''' <summary>
	''' Moves files into one folder as a tracked task, one transaction per file, so a failure on one
	''' file does not stop the rest.
	''' </summary>
	Friend NotInheritable Class MoveFilesTask
		Inherits ServiceTask

		Private ReadOnly Request As MoveFilesRequest

		Private Sub New(req As MoveFilesRequest)
			MyBase.New()
			Me.Request = req
		End Sub

		''' <summary>
		''' Builds the task, hands StartMove to RunTask with no state object, and returns a TaskDTO
		''' carrying the task Id.
		''' </summary>
		Friend Shared Function Run(req As MoveFilesRequest) As TaskDTO
			Dim t As New MoveFilesTask(req)
			t.RunTask(AddressOf t.StartMove, Nothing)
			Return New TaskDTO(t.Id)
		End Function

		Private Sub StartMove(state As Object)
			' A Nothing or empty ID list ends with a warning before any session is opened.
			If Request.FileIDs Is Nothing OrElse Request.FileIDs.Count = 0 Then
				AddWarn("Nothing to move.")
				Return
			End If
			Using New CoreSession
				MoveFiles()
			End Using
		End Sub

		Private Sub MoveFiles()

			Dim targetFolder As ExplorerFolder = Nothing
			' One progress step per ID. NextStep(1) runs after every ID, whether its move
			' succeeded, failed or found no file.
			AddSteps(Request.FileIDs.Count)

			For Each id As Integer In Request.FileIDs
				Try
					Using New CoreTransaction
						' The folder is loaded lazily inside the first file's transaction. If that
						' load throws, targetFolder stays Nothing and the next ID tries again.
						If targetFolder Is Nothing Then
							targetFolder = LoadFolder()
						End If
						Dim pFile As File = File.Load(id)
						If Not pFile Is Nothing Then
							MoveFile(pFile, targetFolder)
						End If
					End Using
				Catch ex As RollbackException
					Me.Failed = True
					SessionManager.RebindSession()
				Catch ex As Exception
					AddError(ex.Message)
					Log.Error("Reparent failed!", ex)
					Me.Failed = True
					SessionManager.RebindSession()
				End Try
				NextStep(1)
			Next

		End Sub

		Private Sub MoveFile(file As File, folder As ExplorerFolder)
			AddInfo("Moving '{0}' ...", file.Name)
			' Flushing before the rules run lets them see the moved file. Rules run only when
			' MoveTo returns True.
			If file.MoveTo(folder) Then
				CurrentSession.Flush()
				ExecRules(file)
			End If
		End Sub

#Region " Rules "

		Private Sub ExecRules(file As File)
			Dim rules As RuleSet = RuleSetCache.Instance.GetRuleSet(RuleEvent.File.Move)
			If Not rules Is Nothing Then
				Dim ctxArgs As New EntityContextArgs(Me, True, True) With { _
					.EntityID = file.Id _
				}
				Dim ctx As New EntityContext(ctxArgs)
				rules.Execute(ctx)

				If ctx.HasErrors Then
					' There are errors. Roll the changes back.
					Dim m As TaskMessageDTO = CreateError("Cannot move {0}:", file.Name)
					For Each s As String In ctx.Errors
						m.AddError(s)
					Next
					AddMessage(m)
					' The exception leaves the CoreTransaction in MoveFiles and is caught there as
					' RollbackException.
					Throw New RollbackException
				ElseIf ctx.HasAlerts Then
					' There are alerts. Add them as messages.
					Dim m As TaskMessageDTO = CreateInfo("Alerts:")
					For Each s As String In ctx.Alerts
						m.AddInfo(s)
					Next
					AddMessage(m)
				End If

				' Reached only when the rules raised no errors, with or without alerts.
				ctx.Flush()
			End If
		End Sub

#End Region

		Private Function LoadFolder() As ExplorerFolder
			' This opens a transaction nested inside the per-file transaction that MoveFiles
			' already holds.
			Using New CoreTransaction
				Dim folder As ExplorerFolder = ExplorerFolder.Load(Request.FolderID)
				If folder Is Nothing Then
					FailTask("Destination folder not found.")
				End If
				If Not folder.IsFileFolder Then
					FailTask("Destination must be a document folder.")
				End If
				Return folder
			End Using
		End Function

	End Class

End Namespace
