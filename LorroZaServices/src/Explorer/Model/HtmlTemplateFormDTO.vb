' Concrete form that points at an HTML template, either by a nullable resource Guid or by a path
' string. Its empty constructor relies on the implicit call to FormDTO's constructor.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A form for displaying an HTML template resource.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class HtmlTemplateFormDTO
    Inherits FormDTO

#Region " Constructor "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Nullable, so Nothing marks the absence of a resource ID; ResourceID and ResourcePath are
    ''' independent, and the class neither requires one of them nor checks that they agree.
    ''' </summary>
    Private _ResourceID As Guid?
    <DataMember()> _
    Public Property ResourceID() As Guid?
      Get
        Return _ResourceID
      End Get
      Set(value As Guid?)
        _ResourceID = value
      End Set
    End Property

    Private _ResourcePath As String
    <DataMember()> _
    Public Property ResourcePath() As String
      Get
        Return _ResourcePath
      End Get
      Set(value As String)
        _ResourcePath = value
      End Set
    End Property

#End Region

  End Class

End Namespace
