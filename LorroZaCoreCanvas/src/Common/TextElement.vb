' Holds serializable text for an element that reports IsCreatable as False. At runtime load, the
' base load runs first and the tags in the text are then replaced in place.
Imports System.Runtime.Serialization

Namespace Common

    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:=CanvasElement.CanvasNS)>
    Public NotInheritable Class TextElement : Inherits Element

#Region " METHODS "

        Public Overrides ReadOnly Property IsCreatable As Boolean
            Get
                Return False
            End Get
        End Property

#End Region

#Region " MEMBERS "

        <DataMember(Order:=1)>
        Public Property Text As String

#End Region

        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            MyBase.LoadActual(ctx)
            Text = ctx.ReplaceTags(Text, Me, NameOf(Text))
        End Sub
    End Class
End Namespace
