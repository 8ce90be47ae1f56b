' Keeps stopwatches by name, creating each one on first use in a lazily built dictionary. Every
' operation goes through GetTarget, so even Stop or Elapsed on an unknown id creates a new
' stopwatch, and Elapsed then returns 0. A blank id maps to one shared stopwatch.
Imports System.Diagnostics

Namespace Internals

    ''' <summary>
    ''' Simple map of named stopwatches
    ''' </summary>
    Friend NotInheritable Class StopwatchMap
        Inherits Lazy(Of Dictionary(Of String, Stopwatch))

        ''' <summary>
        ''' A random GUID created once per process, used as the key whenever the id is blank, so it
        ''' stays apart from named stopwatches.
        ''' </summary>
        Private Shared ReadOnly GlobalID As String = Guid.NewGuid.ToString

        Friend Sub New()
            MyBase.New(False)
        End Sub

        Friend Sub Start(ByVal id As String)
            GetTarget(id).Start()
        End Sub

        Friend Sub [Stop](ByVal id As String)
            GetTarget(id).Stop()
        End Sub

        Friend Sub Reset(ByVal id As String)
            GetTarget(id).Reset()
        End Sub

        Friend Sub Restart(ByVal id As String)
            GetTarget(id).Restart()
        End Sub

        Friend Function Elapsed(ByVal id As String) As Long
            ' Reported in whole milliseconds, counting every interval since the last Reset or
            ' Restart.
            Return GetTarget(id).ElapsedMilliseconds
        End Function

        Private Function GetTarget(ByVal id As String) As Stopwatch
            Dim target As Stopwatch = Nothing
            If String.IsNullOrWhiteSpace(id) Then id = GlobalID
            If Not Value.TryGetValue(id, target) Then
                target = New Stopwatch
                Value(id) = target
            End If
            Return target
        End Function

    End Class
End Namespace
