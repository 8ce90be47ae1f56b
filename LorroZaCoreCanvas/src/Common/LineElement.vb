' Declares a serializable line element with no data of its own; IsCreatable always returns False.
Imports System.Runtime.Serialization

Namespace Common

    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:=CanvasElement.CanvasNS)>
    Public NotInheritable Class LineElement : Inherits Element

        Public Overrides ReadOnly Property IsCreatable As Boolean
            Get
                Return False
            End Get
        End Property
    End Class
End Namespace
