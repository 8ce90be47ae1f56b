Imports System.Runtime.Serialization

Namespace Queries

  ''' <summary>
  ''' Defines an auto value.
  ''' </summary>
  <DataContract(Name:="AutoValue", Namespace:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class AutoValueDTO

    ' <Properties> ===========================================================
#Region "Properties"
#Region "Id"
    ''' <summary>
    ''' Gets the unique identifier of the auto value.
    ''' </summary>
    ''' <value>The unique identifier of the auto value.</value>
    ''' <returns>The unique identifier of the auto value.</returns>
    <DataMember()> _
    Public Property Id() As String
#End Region

#Region "Name"
    ''' <summary>
    ''' Gets the name of the auto value.
    ''' </summary>
    ''' <value>The name of the auto value.</value>
    ''' <returns>The name of the auto value.</returns>
    <DataMember()> _
    Public Property Name() As String
#End Region
#End Region
    ' </Properties> ==========================================================

  End Class

End Namespace
