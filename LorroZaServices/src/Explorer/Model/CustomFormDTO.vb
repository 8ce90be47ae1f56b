' Concrete form with a URL and a navigation flag on top of FormDTO's ID and Type; it stays outside
' the view-form branch of the hierarchy.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A form for displaying a custom HTML resource.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class CustomFormDTO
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

    Private _IsNavigationHidden As Boolean
    <DataMember()> _
    Public Property IsNavigationHidden() As Boolean
      Get
        Return _IsNavigationHidden
      End Get
      Set(value As Boolean)
        _IsNavigationHidden = value
      End Set
    End Property

    ''' <summary>
    ''' URL is kept as a plain String with no parsing or checking, so it arrives as sent, including
    ''' Nothing or empty.
    ''' </summary>
    Private _URL As String
    <DataMember()> _
    Public Property URL() As String
      Get
        Return _URL
      End Get
      Set(value As String)
        _URL = value
      End Set
    End Property

#End Region

  End Class

End Namespace
