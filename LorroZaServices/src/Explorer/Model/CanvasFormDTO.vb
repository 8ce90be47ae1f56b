' Concrete form that adds a canvas Guid to the ID and Type inherited from FormDTO.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A form for displaying a canvas.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class CanvasFormDTO
    Inherits FormDTO

#Region " Constructor "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' A non-nullable Guid, so a form that never sets it, or a message that omits it, carries
    ''' Guid.Empty.
    ''' </summary>
    Private _CanvasID As Guid
    <DataMember()> _
    Public Property CanvasID() As Guid
      Get
        Return _CanvasID
      End Get
      Set(value As Guid)
        _CanvasID = value
      End Set
    End Property

#End Region

  End Class

End Namespace
