' Defines a serializable canvas element holding plain text, which is replaced in place by its
' tag-resolved form at run time.
Imports System.Runtime.Serialization

Namespace Elements
<DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")> Public NotInheritable Class TextElement : Inherits Element

#Region "    Properties"

#Region "        Text"

    <DataMember(Order:=1)> Public Property Text As String

#End Region

#End Region

#Region "    Public Methods"
    Public Overrides Sub LoadActual(ctx As ICanvasContext)
        MyBase.LoadActual(ctx)
        Text = ctx.ReplaceTags(Text, Me, NameOf(Text))
    End Sub
#End Region

End Class
End Namespace
