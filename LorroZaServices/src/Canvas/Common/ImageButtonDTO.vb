Imports System.Runtime.Serialization

Namespace Canvas.Common
''' <summary>
''' The wire name is "ImageButton", not the class name, so renaming the class keeps existing
''' payloads valid but changing Name or Namespace does not.
''' </summary>
<DataContract(Name:="ImageButton", Namespace:="http://schemas.garvira.com/v5.3.0/services")>
Public NotInheritable Class ImageButtonDTO : Inherits ElementDTO

#Region "Data Members - Accessor Methods"

#Region "Image"

    Private _Image As String
    ''' <summary>
    ''' The image URL for this button. There should be 3 files of form <i>imagename</i>.png, <i>imagename</i>_over.png, and <i>imagename</i>_disabled.png.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    <DataMember()> _
    Public Property Image() As String
        Get
            Return Me._Image
        End Get
        Set(value As String)
            Me._Image = value
        End Set
    End Property

#End Region

#Region "Tooltip"

    Private _Tooltip As String
    ''' <summary>
    ''' The tooltip to be displayed for this button
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    <DataMember()> _
    Public Property Tooltip() As String
        Get
            Return Me._Tooltip
        End Get
        Set(value As String)
            Me._Tooltip = value
        End Set
    End Property

#End Region

#Region "OnClick"

    Private _OnClick As ActionDTO
    ''' <summary>
    ''' Action to take when button is clicked.
    ''' </summary>
    ''' <value>ActionDTO</value>
    ''' <returns>ActionDTO</returns>
    <DataMember()> _
    Public Property OnClick() As ActionDTO
        Get
            Return Me._OnClick
        End Get
        Set(value As ActionDTO)
            Me._OnClick = value
        End Set
    End Property

#End Region

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Underlying values follow declaration order (Image = 0, OnClick = 1), so inserting or
    ''' reordering members changes them.
    ''' </summary>
    Public Enum [Error]
        Image
        OnClick
    End Enum

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Gives new instances a non-null OnClick. DataContractSerializer skips constructors, so a
    ''' deserialized button can still have Nothing here.
    ''' </summary>
    Sub New()
        Me.OnClick = New ActionDTO
    End Sub
#End Region

End Class
End Namespace
