' Defines a serializable canvas button with label, tooltip, enabled flag and click action.
' LoadDesign checks the design-time state and SaveDesign validates it before saving. LoadActual
' resolves values against a canvas context at run time. Each override runs the base logic first.
Imports System.Runtime.Serialization

Namespace Elements
<DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")> Public NotInheritable Class ButtonElement : Inherits Element

#Region "    Properties"

#Region "        Label"

    <DataMember(Order:=1)> Public Property Label As String

#End Region

#Region "        Tooltip"

    ''' <summary>
    ''' EmitDefaultValue False omits a Nothing tooltip from the serialized data.
    ''' </summary>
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
        ' Enabled is loaded first because its value decides whether an action is required; a
        ' disabled button skips the action check.
        If Enabled.Value = True Then
            ' The null-conditional makes a Nothing OnClick read as a missing ID, so an error is
            ' recorded instead of an exception.
            If String.IsNullOrWhiteSpace(OnClick?.ID) = True Then
                AddError(0, My.Resources.ACTION_IS_REQUIRED, NameOf(OnClick))
            Else
                OnClick.Load(ctx, Me, NameOf(OnClick))
            End If
        End If
        ' ReplaceTags overwrites the stored label and tooltip, so after this call they hold the
        ' resolved text.
        Label = ctx.ReplaceTags(Label, Me, NameOf(Label))
        Tooltip = ctx.ReplaceTags(Tooltip, Me, NameOf(Tooltip))
    End Sub

    Public Overrides Sub LoadDesign()
        MyBase.LoadDesign()
        ' Replacing a Nothing action here gives SaveDesign an instance to call IsValid on.
        If OnClick Is Nothing Then OnClick = New Action
        If String.IsNullOrWhiteSpace(OnClick.ID) = True Then AddError(0, My.Resources.ACTION_IS_REQUIRED, NameOf(OnClick))
    End Sub

    Public Overrides Function SaveDesign() As Boolean
        Return MyBase.SaveDesign() AndAlso IsValid(Enabled.Text, Label) AndAlso OnClick.IsValid(Me)
    End Function
#End Region

End Class
End Namespace
