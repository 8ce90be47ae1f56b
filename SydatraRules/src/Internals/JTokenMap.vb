Imports Newtonsoft.Json.Linq

Namespace Internals

    ''' <summary>
    ''' Simple map of named JToken instances.
    ''' </summary>
    Friend NotInheritable Class JTokenMap
        Inherits ObjectMap(Of JToken)

    End Class
End Namespace
