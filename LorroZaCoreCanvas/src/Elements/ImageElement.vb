' Defines a serializable static canvas image with a tooltip. The image is required when the design
' is loaded, and it is validated again on save.
Imports System.Runtime.Serialization

Namespace Elements

<DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")> Public NotInheritable Class ImageElement : Inherits Element

#Region "    Properties"

#Region "        Image"

    <DataMember(Order:=1)> Public Property Image As String

#End Region

#Region "        Tooltip"

    <DataMember(Order:=2)> Public Property Tooltip As String

#End Region

#End Region

#Region "    Public Methods"
    Public Overrides Sub LoadDesign()
        MyBase.LoadDesign()
        If String.IsNullOrWhiteSpace(Image) = True Then AddError(0, My.Resources.IMAGE_IS_REQUIRED)
    End Sub

    Public Overrides Function SaveDesign() As Boolean
        ' Only Image is passed for validation here; the tooltip is not checked.
        Return MyBase.SaveDesign() AndAlso IsValid(Image)
    End Function
#End Region

End Class
End Namespace
