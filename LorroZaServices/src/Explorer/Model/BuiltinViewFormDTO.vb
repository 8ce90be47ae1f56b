' Abstract view form that adds three built-in view settings to the ViewID and ViewStateID
' inherited from ViewFormDTO. Only its subclasses, such as FileExplorerFormDTO and
' FileFolderFormDTO, can be created or serialized.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A form for displaying a builtin view.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
  Public MustInherit Class BuiltinViewFormDTO
    Inherits ViewFormDTO

#Region " Constructor "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Protected Sub New()
      ' Protected because the class is MustInherit; it chains to ViewFormDTO and then FormDTO,
      ' which set nothing, so every member starts at 0, Nothing or False.
      MyBase.New()
    End Sub

#End Region

#Region " Properties "

    Private _BuiltInViewID As Integer
    <DataMember()> _
    Public Property BuiltInViewID() As Integer
      Get
        Return _BuiltInViewID
      End Get
      Set(value As Integer)
        _BuiltInViewID = value
      End Set
    End Property

    Private _BuiltInViewStateID As String
    <DataMember()> _
    Public Property BuiltInViewStateID() As String
      Get
        Return _BuiltInViewStateID
      End Get
      Set(value As String)
        _BuiltInViewStateID = value
      End Set
    End Property

    Private _UseBuiltInView As Boolean
    <DataMember()> _
    Public Property UseBuiltInView() As Boolean
      Get
        Return _UseBuiltInView
      End Get
      Set(value As Boolean)
        _UseBuiltInView = value
      End Set
    End Property

#End Region

  End Class

End Namespace
