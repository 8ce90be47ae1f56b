' Holds a text template and the value resolved from it. Load clears Value and refills it by having
' the canvas context replace the data tags in Text, and logs an error on the element if that
' replacement fails. HashProperty feeds Text into an incremental hash, or Value when Text is
' blank.
#Region " Imports "

Imports System.Runtime.Serialization
Imports System.Web
Imports Sydatra.Core.Security

#End Region

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.garvira.com/v6.0.0/canvas")>
    Public NotInheritable Class StringProperty

#Region " Properties "

        <DataMember(EmitDefaultValue:=False, Order:=1)>
        Public Property Text As String

        <DataMember(EmitDefaultValue:=False, Order:=2)>
        Public Property Value As String

        Public ReadOnly Property HasValue As Boolean
            Get
                ' False for Nothing, empty or whitespace-only values, so a tag result of "  "
                ' counts as no value.
                Return Not String.IsNullOrWhiteSpace(Value)
            End Get
        End Property

#End Region

#Region " Public Methods "

        Public Sub Load(ctx As ICanvasContext, e As Element, prefix As String)

            If Not String.IsNullOrWhiteSpace(Text) Then

                ' Value is cleared before replacement, so a failed replacement or a blank result
                ' leaves it Nothing rather than stale.
                Value = Nothing
                Dim result As String = Nothing

                If Not ctx.ReplaceTags(Text, result) Then
                    e.AddError(String.Format("{0}: Text contains Data Tag errors.", prefix))
                    Return
                End If

                If Not String.IsNullOrWhiteSpace(result) Then Value = result

            End If

        End Sub

        Public Sub HashProperty(hash As IncrementalHash)

            If Not String.IsNullOrWhiteSpace(Text) Then
                hash.Apply(Text)
            Else
                ' With no template, the stored Value is hashed, so a property set directly by
                ' value still changes the hash.
                hash.Apply(Value)
            End If

        End Sub

#End Region

    End Class

End Namespace
