Imports System.Runtime.Serialization

Namespace Queries

  ''' <summary>
  ''' This class is MustInherit, so clients send a derived request. ColumnId is shared by
  ''' ColumnInfoRequest and FilterInfoRequest, and the inherited PaletteRequest members are
  ''' serialized before it.
  ''' </summary>
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")> _
  Public MustInherit Class ColumnRequest
    Inherits PaletteRequest

    ' <Properties> ===========================================================
#Region "Properties"
#Region "Column Id"
    ''' <summary>
    ''' Gets or sets the unique identifer of the Column to be returned.
    ''' </summary>
    ''' <value>The unique identifier of the Column to be returned.</value>
    ''' <returns>The unique identifier of the Column to be returned.</returns>
    <DataMember()> _
    Public Property ColumnId() As String
#End Region
#End Region
    ' </Properties> ==========================================================

  End Class

End Namespace
