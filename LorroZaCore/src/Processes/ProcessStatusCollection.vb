' Set of ProcessStatus entries owned by a Process. Add builds a status bound to the parent process
' from a name and an icon, stores it in the set and returns it.
Imports Sydatra.Data
Imports Sydatra.Data.Collections

Namespace Processes

    Public NotInheritable Class ProcessStatusCollection
        Inherits SetCollection(Of Process, ProcessStatus)

#Region " Constructors "

        Protected Sub New()
        End Sub

        Friend Sub New(parent As Process)
            MyBase.New(parent)
        End Sub

#End Region

#Region " Methods "

        Public Overloads Function Add(name As String, icon As String) As ProcessStatus
            Dim status As New ProcessStatus(Parent, name, icon)
            Items.Add(status)
            Return status
        End Function

#End Region

    End Class

End Namespace
