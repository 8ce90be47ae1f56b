' Concrete view form that adds three display settings to ViewFormDTO's view members and FormDTO's
' ID and Type. The serializer writes the base-class members before these.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A form for displaying the explorer dynamic browse view (of the type decided by the explorer's view filter).
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class ContentListFormDTO
    Inherits ViewFormDTO

#Region " Constructor "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

#End Region

#Region " Properties "

    Private _AllowCreateEntity As Boolean
    <DataMember()> _
    Public Property AllowCreateEntity() As Boolean
      Get
        Return _AllowCreateEntity
      End Get
      Set(value As Boolean)
        _AllowCreateEntity = value
      End Set
    End Property

    ''' <summary>
    ''' If the message omits this element, the field keeps the default value of its type, since the
    ''' member is not marked IsRequired.
    ''' </summary>
    Private _DoubleClickMode As DoubleClickMode
    <DataMember()> _
    Public Property DoubleClickMode() As DoubleClickMode
      Get
        Return _DoubleClickMode
      End Get
      Set(value As DoubleClickMode)
        _DoubleClickMode = value
      End Set
    End Property

    ''' <summary>
    ''' Two independent Booleans; nothing here ties PromptAfterCreate to AllowCreateEntity, so any
    ''' combination of the two can be sent.
    ''' </summary>
    Private _PromptAfterCreate As Boolean
    <DataMember()> _
    Public Property PromptAfterCreate() As Boolean
      Get
        Return _PromptAfterCreate
      End Get
      Set(value As Boolean)
        _PromptAfterCreate = value
      End Set
    End Property

#End Region

  End Class

End Namespace
