' A canvas image element, serialized with Image before Tooltip, that records an error when its
' design loads without an image and saves only if the base save and IsValid(Image) both succeed.
Imports System.Runtime.Serialization

Namespace Common

    <ElementName(GetType(ElementNames))>
    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class ImageElement
        Inherits [Element]

        Private _Image As String
        Private _Tooltip As String

        ''' <summary>
        ''' Order 1 places Image ahead of Tooltip in the serialized contract.
        ''' </summary>
        <DataMember(Order:=1)>
        Public Property Image() As String
            Get
                Return _Image
            End Get
            Set(value As String)
                _Image = value
            End Set
        End Property

        <DataMember(Order:=2)>
        Public Property Tooltip() As String
            Get
                Return _Tooltip
            End Get
            Set(value As String)
                _Tooltip = value
            End Set
        End Property

        Public Overrides Sub LoadDesign()
            MyBase.LoadDesign()
            ' Base loading runs first; null, empty and whitespace-only values all count as
            ' missing.
            If String.IsNullOrWhiteSpace(Image) Then
                AddError(0, My.Resources.IMAGE_IS_REQUIRED)
            End If
        End Sub

        Public Overrides Function SaveDesign() As Boolean
            ' AndAlso skips IsValid whenever the base save returns False.
            Return MyBase.SaveDesign() AndAlso IsValid(Image)
        End Function
    End Class
End Namespace
