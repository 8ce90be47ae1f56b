' Holds named values of any type in a dictionary that data-contract serialization writes as Item
' entries with ID and Value elements.
Imports System.Runtime.Serialization

Namespace Forms
    <CollectionDataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas", ItemName:="Item", KeyName:="ID", ValueName:="Value")>
    Public NotInheritable Class ScriptContext
        Inherits Dictionary(Of String, Object)
    End Class
End Namespace
