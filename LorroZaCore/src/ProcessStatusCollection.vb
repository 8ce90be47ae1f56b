Option Strict On
Option Explicit On

Imports Sydatra.Core
Imports Sydatra.Core.Internals

Public NotInheritable Class ProcessStatusCollection
  Inherits SetCollection(Of Process, ProcessStatus)

#Region " Constructors "

  Protected Sub New()
    ' for Hibernate
  End Sub

  Friend Sub New(ByVal parent As Process)
    MyBase.New(parent)
  End Sub

#End Region

#Region " Methods "

  ''' <summary> 
  ''' Create a new status for the parent process and add it to this collection.
  ''' </summary>
  Public Function Add(ByVal name As String, ByVal icon As String) As ProcessStatus
    ' The status is bound to this collection's parent process before it is added, so its Process
    ' and its owner match.
    Dim status As New ProcessStatus(Parent, name, icon)
    Items.Add(status)
    Return status
  End Function

#End Region

End Class
