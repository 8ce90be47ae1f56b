' Wraps a ReaderWriterLockSlim so callers can run a delegate under a shared read lock or an
' exclusive write lock. The lock is released afterwards even when the delegate throws. Acquisition
' never gives up: each attempt waits longer than the last. Every failed wait is logged at debug
' level under the logger for the type given to Create.
Option Strict On
Option Explicit On
Option Infer On
Imports System.Threading
Imports Sydatra.Logging

Namespace Internals

Public NotInheritable Class LockManager

    Private Const TIMEOUT_INC As Integer = 50
    Private Const TIMEOUT_START As Integer = 100

    Private ReadOnly Log As ILog
    Private ReadOnly Lock As ReaderWriterLockSlim

    Private Sub New(type As Type, policy As LockRecursionPolicy)
        Log = LogManager.GetLogger(type)
        Lock = New ReaderWriterLockSlim(policy)
    End Sub

    ''' <summary>
    ''' Recursion is allowed by default; with NoRecursion, re-entering the same lock on one thread
    ''' throws LockRecursionException.
    ''' </summary>
    Public Shared Function Create(Of T)(Optional allowRecursion As Boolean = True) As LockManager
        Dim policy As LockRecursionPolicy = If(allowRecursion, LockRecursionPolicy.SupportsRecursion, LockRecursionPolicy.NoRecursion)
        Return New LockManager(GetType(T), policy)
    End Function

    Public Function Read(Of T)(func As Func(Of T)) As T
        Dim timeout As Integer = TIMEOUT_START
        Do While True
            If Lock.TryEnterReadLock(timeout) Then
                If Log.IsDebugEnabled Then : Log.Debug("Obtained read lock.") : End If
                Exit Do
            End If
            If Log.IsDebugEnabled Then : Log.Debug("Waiting to obtain read lock.") : End If
            ' Successive waits are 100, 150, 200 ms and so on until the lock is obtained.
            timeout += TIMEOUT_INC
        Loop

        Try
            Return func.Invoke()
        Finally
            Lock.ExitReadLock()
            If Log.IsDebugEnabled Then : Log.Debug("Released read lock.") : End If
        End Try
    End Function

    Public Sub Write(action As Action)
        Dim timeout As Integer = TIMEOUT_START
        Do While True
            If Lock.TryEnterWriteLock(timeout) Then
                If Log.IsDebugEnabled Then : Log.DebugFormat("Obtained write lock. ({0})", New Object() {Lock.RecursiveWriteCount}) : End If
                Exit Do
            End If
            If Log.IsDebugEnabled Then : Log.Debug("Waiting to obtain write lock.") : End If
            timeout += TIMEOUT_INC
        Loop

        Try
            ' Under either policy, calling Write from inside a Read delegate throws, since the
            ' lock does not upgrade a read lock already held.
            action.Invoke()
        Finally
            Lock.ExitWriteLock()
            If Log.IsDebugEnabled Then : Log.DebugFormat("Released write lock. ({0})", New Object() {Lock.RecursiveWriteCount}) : End If
        End Try
    End Sub

End Class

End Namespace
