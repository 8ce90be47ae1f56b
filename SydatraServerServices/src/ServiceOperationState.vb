Imports Sydatra.Data
Imports Sydatra.Logging
Imports PostSharp.Aspects

''' <summary>
''' Per-call data session, transaction flag and logger for one service operation.
''' </summary>
Friend NotInheritable Class ServiceOperationState

#Region " Declarations "

  Private Log As ILog
  Private Session As CoreSession
  Private Transaction As Boolean
  Private ResumesCaller As Boolean

#End Region

#Region " Methods "

  Friend Sub BeginSession(transaction As Boolean, commitOnEntry As Boolean)
    ' Commits any transaction already open before the new session starts. Its caller (a request or
    ' another operation) goes on in a new one when this operation ends.
    If commitOnEntry Then
      ResumesCaller = CoreTransaction.IsActive()
      CoreTransaction.Commit()
    End If
    Session = New CoreSession()
    If transaction Then
      ' Holds whether Begin started a transaction, so only a transaction started here is
      ' committed.
      Me.Transaction = CoreTransaction.Begin()
    End If
  End Sub

  Friend Sub CommitSession()
    If Transaction Then
      ' The transaction ends before the session is disposed. Fields are cleared so a second call
      ' does nothing.
      CoreTransaction.Commit()
      Transaction = False
    End If
    If Session IsNot Nothing Then
      Session.Dispose()
      Session = Nothing
    End If
    ResumeCaller()
  End Sub

  Friend Sub RollbackSession()
    If Transaction Then
      CoreTransaction.Rollback(True)
      Transaction = False
    ElseIf CoreTransaction.IsActive() Then
      ' What this operation wrote is in its caller's transaction (a request's or another operation's): that
      ' one is rolled back, and its caller goes on in a new one when this operation ends.
      CoreTransaction.Rollback(True)
      ResumesCaller = True
    End If
    If Session IsNot Nothing Then
      Session.Dispose()
      Session = Nothing
    End If
    ResumeCaller()
  End Sub

  ''' <summary>
  ''' Begins the transaction that the caller had open on entry, committed there.
  ''' </summary>
  Private Sub ResumeCaller()
    If ResumesCaller Then
      ResumesCaller = False
      CoreTransaction.Begin()
    End If
  End Sub

  Friend Function GetLog(args As MethodExecutionArgs) As ILog
    If Log Is Nothing Then
      ' Named after the type the method was reflected from.
      Log = LogManager.GetLogger(args.Method.ReflectedType)
    End If
    Return Log
  End Function

#End Region

End Class
