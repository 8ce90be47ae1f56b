' Describes a form type and is sent under the contract name FormType rather than the class name,
' because the DataContract sets Name. FormTypeCollection writes lists of these as Type elements,
' and FormDTO.Type holds one.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' Data transfer object for a form type.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services", Name:="FormType")> _
  Public NotInheritable Class FormTypeDTO

#Region " Properties "

    ''' <summary>
    ''' ID is an Integer while CustomID is a separate String; the class holds both and derives
    ''' neither from the other.
    ''' </summary>
    Private _ID As Integer
    <DataMember()> _
    Public Property ID() As Integer
      Get
        Return _ID
      End Get
      Set(value As Integer)
        _ID = value
      End Set
    End Property

    Private _CustomID As String
    <DataMember()> _
    Public Property CustomID() As String
      Get
        Return _CustomID
      End Get
      Set(value As String)
        _CustomID = value
      End Set
    End Property

    Private _Icon As String
    <DataMember()> _
    Public Property Icon() As String
      Get
        Return _Icon
      End Get
      Set(value As String)
        _Icon = value
      End Set
    End Property

    Private _Name As String
    <DataMember()> _
    Public Property Name() As String
      Get
        Return _Name
      End Get
      Set(value As String)
        _Name = value
      End Set
    End Property

    ''' <summary>
    ''' All five members are optional on the wire, so an omitted Description or Name arrives as
    ''' Nothing.
    ''' </summary>
    Private _Description As String
    <DataMember()> _
    Public Property Description() As String
      Get
        Return _Description
      End Get
      Set(value As String)
        _Description = value
      End Set
    End Property

#End Region

  End Class

End Namespace
