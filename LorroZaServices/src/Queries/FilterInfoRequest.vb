Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace Queries

  ''' <summary>
  ''' Used to retrieve the details for a column filter.
  ''' </summary>
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class FilterInfoRequest
    Inherits ColumnRequest

    ' <Properties> ===========================================================
#Region "Properties"
#Region "ScalarFunctionId"
    ''' <summary>
    ''' Gets or sets the scalar function identifier.
    ''' </summary>
    ''' <value>The scalar function identifier.</value>
    <DataMember()> _
    Public Property ScalarFunctionId() As String
#End Region

#Region "AutoValue Id"
    ''' <summary>
    ''' Gets or sets the auto value identifier.
    ''' </summary>
    ''' <value>The select value identifier.</value>
    <DataMember()> _
    Public Property AutoValueId() As String
#End Region
#End Region
    ' </Properties> ==========================================================

  End Class

End Namespace
