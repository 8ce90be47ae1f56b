' Serializable canvas element holding an optional trimmed label and a decimal current/maximum
' pair; loading substitutes tags in the label and saving also requires the label to pass
' validation.
Imports System.Runtime.Serialization

Namespace Common
    <DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas"), ElementName(GetType(ElementNames))>
    Public NotInheritable Class ProgressBar
        Inherits Element

        Private _label As String

        <DataMember(Order:=1, EmitDefaultValue:=False)>
        Public Property Label As String
            Get
                Return _label
            End Get
            Set(value As String)
                ' Blank or whitespace labels become Nothing, so EmitDefaultValue omits them;
                ' otherwise "  Done " is stored as "Done".
                If String.IsNullOrWhiteSpace(value) Then
                    _label = Nothing
                    Return
                End If
                _label = value.Trim
            End Set
        End Property

        <DataMember(Order:=2)>
        Public Property CurrentValue As Decimal

        <DataMember(Order:=3)>
        Public Property MaximumValue As Decimal

        Public Overrides ReadOnly Property IsCreatable As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            MyBase.LoadActual(ctx)
            ' The substituted text goes back through the Label setter, so it is trimmed again.
            Label = ctx.ReplaceTags(Label, Me, NameOf(Label))
        End Sub

        Public Overrides Function SaveDesign() As Boolean
            ' AndAlso skips the label check when the base save fails.
            Return MyBase.SaveDesign AndAlso IsValid(Label)
        End Function
    End Class
End Namespace
