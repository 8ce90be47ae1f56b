' Serializable set of user IDs written as ID elements; HashSet drops duplicate IDs.
Imports System.Runtime.Serialization

Namespace Settings
    
    <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="ID")>
    Public NotInheritable Class UserIdCollection
        Inherits HashSet(Of Integer)
    End Class

End Namespace
