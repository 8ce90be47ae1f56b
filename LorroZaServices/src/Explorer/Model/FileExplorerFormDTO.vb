' Concrete built-in view form that adds one mode setting to the members from BuiltinViewFormDTO,
' ViewFormDTO and FormDTO.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A form for displaying a file explorer.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class FileExplorerFormDTO
    Inherits BuiltinViewFormDTO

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
    ''' If the message omits ExplorerMode, the field keeps its type's default value, since the
    ''' member is not marked IsRequired.
    ''' </summary>
    Private _ExplorerMode As FileExplorerMode
    <DataMember()> _
    Public Property ExplorerMode() As FileExplorerMode
      Get
        Return _ExplorerMode
      End Get
      Set(value As FileExplorerMode)
        _ExplorerMode = value
      End Set
    End Property

#End Region

  End Class

End Namespace
