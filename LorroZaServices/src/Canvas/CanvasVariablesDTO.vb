' Serializable dictionary of named canvas variables, written as Item elements that each hold a
' Name and a Value.
Imports System.Runtime.Serialization

Namespace Canvas
    <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Item", KeyName:="Name", ValueName:="Value")>
    Public NotInheritable Class CanvasVariablesDTO
        Inherits Dictionary(Of String, CanvasVariableDTO)

        Sub New()

            ' Keys compare ordinally and ignore case, so adding both "Total" and "TOTAL" throws as
            ' a duplicate key.
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class
End Namespace
