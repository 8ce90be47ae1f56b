' Plain settable data holder for one process node, with its id, icon, name and a flag for having
' children.
Imports Sydatra
Imports Sydatra.Data

Namespace Processes

  Public NotInheritable Class ProcessNodeUIO
    Public Property Id As Integer

    Public Property Icon As String
    Public Property Name As String
    Public Property HasChildren As Boolean
  End Class
End Namespace
