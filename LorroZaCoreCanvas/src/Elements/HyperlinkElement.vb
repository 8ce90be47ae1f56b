Imports System.Runtime.Serialization

Namespace Elements
<DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")> Public NotInheritable Class HyperlinkElement : Inherits Element

#Region "    Properties"

#Region "        Label"

    <DataMember(Order:=1)> Public Property Label As String

#End Region

#Region "        Tooltip"

    <DataMember(Order:=2, EmitDefaultValue:=False)> Public Property Tooltip As String

#End Region

#Region "        Enabled"

    <DataMember(Order:=3)> Public Property Enabled As New BooleanProperty

#End Region

#Region "        OnClick"

    <DataMember(Order:=4)> Public Property OnClick As New Action

#End Region

#End Region

#Region "    Public Methods"
    Public Overrides Sub LoadActual(ctx As ICanvasContext)
        MyBase.LoadActual(ctx)
        Enabled.Load(ctx, Me, NameOf(Enabled))
        ' A link only needs an action when its loaded enabled value is True; otherwise no action
        ' is loaded or reported.
        If Enabled.Value = True Then
            If String.IsNullOrWhiteSpace(OnClick?.ID) = True Then
                AddError(0, My.Resources.ACTION_IS_REQUIRED, NameOf(OnClick))
            Else
                OnClick.Load(ctx, Me, NameOf(OnClick))
            End If
        End If
        Label = ctx.ReplaceTags(Label, Me, NameOf(Label))
        Tooltip = ctx.ReplaceTags(Tooltip, Me, NameOf(Tooltip))
    End Sub

    Public Overrides Sub LoadDesign()
        MyBase.LoadDesign()
        If OnClick Is Nothing Then OnClick = New Action
        If String.IsNullOrWhiteSpace(OnClick.ID) = True Then AddError(0, My.Resources.ACTION_IS_REQUIRED, NameOf(OnClick))
    End Sub

    Public Overrides Function SaveDesign() As Boolean
        ' AndAlso short-circuits, so each later check runs only when every earlier one passed.
        Return MyBase.SaveDesign() AndAlso IsValid(Enabled.Text, Label) AndAlso OnClick.IsValid(Me)
    End Function
#End Region

End Class
End Namespace
