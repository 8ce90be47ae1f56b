' Holds a process's statuses; Add builds each one with the set's Parent process as its owner and
' places it in Items.
Namespace Processes
    Public NotInheritable Class ProcessStatusSet
        Inherits Sydatra.Data.Collections.SetCollection(Of Process, ProcessStatus)

        Protected Sub New()
        End Sub

        Friend Sub New(parent As Process)
            MyBase.New(parent)
        End Sub

        Public Function Add(name As String, icon As String) As ProcessStatus
            Dim stat As New ProcessStatus(Me.Parent, name, icon)

            Me.Items.Add(stat)

            Return stat
        End Function

    End Class
End Namespace
