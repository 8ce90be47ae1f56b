' Abstract root of the form contracts, holding the ID and the FormTypeDTO that every form shares.
' It also keeps a registry of subtypes that the serializer consults.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A form.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services"), KnownType("GetKnownTypes")> _
  Public MustInherit Class FormDTO

#Region " Static Members "

    Private Shared ReadOnly KnownTypes As New HashSet(Of Type)

    ''' <summary>
    ''' Named by the KnownType attribute, so the serializer calls it by reflection; it must stay
    ''' Shared and parameterless, and it must return IEnumerable(Of Type).
    ''' </summary>
    Private Shared Function GetKnownTypes() As IEnumerable(Of Type)
      Return KnownTypes
    End Function

    ''' <summary>
    ''' A derived form can travel through a member typed FormDTO only if it is added here before
    ''' that contract is built, since the serializer reads the set at that point. The HashSet
    ''' ignores repeated registrations.
    ''' </summary>
    Public Shared Sub AddKnownType(type As Type)
      KnownTypes.Add(type)
    End Sub

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Protected Sub New()
    End Sub

#End Region

#Region " Properties "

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

    Private _Type As FormTypeDTO
    <DataMember()> _
    Public Property Type() As FormTypeDTO
      Get
        Return _Type
      End Get
      Set(value As FormTypeDTO)
        _Type = value
      End Set
    End Property

#End Region

  End Class

End Namespace
