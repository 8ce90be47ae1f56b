' Defines a serializable canvas button shown as an image, with tooltip, enabled flag and click
' action. At design time it requires an image and ensures an action object exists. At run time it
' loads the action only when one is set. Only the tooltip is tag-resolved; the image value is left
' as stored.
Imports System.Runtime.Serialization

Namespace Elements
<DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")> Public NotInheritable Class ImageButtonElement : Inherits Element

#Region "    Properties"

#Region "        Image"

    <DataMember(Order:=1)> Public Property Image As String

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
        If Enabled.Value = True Then
            ' Unlike the text button, an empty action ID records no error here; the action is
            ' simply left unloaded.
            If String.IsNullOrWhiteSpace(OnClick?.ID) = False Then
                OnClick.Load(ctx, Me, NameOf(OnClick))
            End If
        End If
        Tooltip = ctx.ReplaceTags(Tooltip, Me, NameOf(Tooltip))
    End Sub

    Public Overrides Sub LoadDesign()
        MyBase.LoadDesign()
        ' The image is required at design time, but the action ID is not checked in this method.
        If String.IsNullOrWhiteSpace(Image) = True Then AddError(0, My.Resources.IMAGE_IS_REQUIRED)
        If OnClick Is Nothing Then OnClick = New Action
    End Sub

    Public Overrides Function SaveDesign() As Boolean
        Return MyBase.SaveDesign() AndAlso IsValid(Enabled.Text, Image) AndAlso OnClick.IsValid(Me)
    End Function
#End Region

End Class
End Namespace
