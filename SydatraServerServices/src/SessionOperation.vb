' Extends the service aspect so each operation runs in its own data session, optionally inside a
' transaction: the session begins on entry, commits on success and rolls back on exception.
Imports PostSharp.Aspects
Imports PostSharp.Extensibility
Imports PostSharp.Serialization

<PSerializable>
<MulticastAttributeUsage(AllowMultiple:=False, PersistMetaData:=True)>
Public NotInheritable Class SessionOperation
  Inherits ServiceOperation

#Region " Properties "

  Public Property CommitOnEntry As Boolean
  Public Property Transaction As Boolean = True

#End Region

#Region " Methods "

  Public Overrides Sub OnEntry(args As MethodExecutionArgs)
    MyBase.OnEntry(args)
    args.GetState().BeginSession(Transaction, CommitOnEntry)
  End Sub

  Public Overrides Sub OnException(args As MethodExecutionArgs)
    ' The session is rolled back before the base handler turns the exception into a response.
    args.GetState().RollbackSession()
    MyBase.OnException(args)
  End Sub

  Public Overrides Sub OnSuccess(args As MethodExecutionArgs)
    args.GetState().CommitSession()
  End Sub

#End Region


End Class
