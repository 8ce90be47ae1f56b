' Defines a serializable canvas element holding markup text, which has its tags resolved against
' the canvas context at run time.
Imports System.Runtime.Serialization

Namespace Elements
<DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")> Public NotInheritable Class MarkupElement : Inherits Element

#Region "    Properties"

#Region "        Markup"

    <DataMember(Order:=1)> Public Property Markup As String

#End Region

#End Region

#Region "    Public Methods"
    Public Overrides Sub LoadActual(ctx As ICanvasContext)
        MyBase.LoadActual(ctx)
        Markup = ctx.ReplaceTags(Markup, Me, NameOf(Markup))
    End Sub
#End Region

End Class
End Namespace
