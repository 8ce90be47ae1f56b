Imports System.Xml.Linq

Namespace Internals

    ''' <summary>
    ''' Simple map of named XElement instances.
    ''' </summary>
    Friend NotInheritable Class XElementMap
        Inherits ObjectMap(Of XElement)

    End Class
End Namespace
