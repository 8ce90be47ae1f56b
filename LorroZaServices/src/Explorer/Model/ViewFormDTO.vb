' Abstract middle layer between FormDTO and the view forms, adding a view ID and a view state ID
' that every view subclass inherits.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A form displaying a view (builtin or dynamic).
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
  Public MustInherit Class ViewFormDTO
    Inherits FormDTO

#Region " Constructor "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Protected Sub New()
      MyBase.New()
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' ViewID is an Integer and ViewStateID a String; BuiltinViewFormDTO adds a parallel
    ''' BuiltInViewID and BuiltInViewStateID pair, and nothing here relates the two pairs.
    ''' </summary>
    Private _ViewID As Integer
    <DataMember()> _
    Public Property ViewID() As Integer
      Get
        Return _ViewID
      End Get
      Set(value As Integer)
        _ViewID = value
      End Set
    End Property

    Private _ViewStateID As String
    <DataMember()> _
    Public Property ViewStateID() As String
      Get
        Return _ViewStateID
      End Get
      Set(value As String)
        _ViewStateID = value
      End Set
    End Property

#End Region

  End Class

End Namespace
