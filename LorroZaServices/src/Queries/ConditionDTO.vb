Imports System.Runtime.Serialization

Namespace Queries

  ''' <summary>
  ''' Defines a condition.
  ''' </summary>
  <DataContract(Name:="Condition", Namespace:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class ConditionDTO

    ' <Properties> ===========================================================
#Region "Properties"
#Region "Id"
    ''' <summary>
    ''' Gets or sets the condition identifier.
    ''' </summary>
    ''' <value>The condition identifier.</value>
    <DataMember()> _
    Public Property Id() As Guid
#End Region

#Region "IsEnabled"
    ''' <summary>
    ''' Indicates whether the condition and it's descendants are complete and applicable for execution.
    ''' </summary>
    <DataMember()> _
    Public Property IsEnabled() As Boolean = True
#End Region

#Region "OperatorName"
    ''' <summary>
    ''' Defines the logical comparison operator that will be used to compare the results of the Filters and Conditions.
    ''' </summary>
    <DataMember()> _
    Public Property OperatorName() As String = "and"
#End Region

#Region "Filters"
    ''' <summary>
    ''' Defines the filters to be negotiated.
    ''' </summary>
    <DataMember()> _
    Public Property Filters() As List(Of FilterDTO) = New List(Of FilterDTO)
#End Region

#Region "Conditions"
    ''' <summary>
    ''' Defines a second level of conditions to be run.
    ''' </summary>
    <DataMember()> _
    Public Property Conditions() As List(Of ConditionDTO) = New List(Of ConditionDTO)
#End Region
#End Region
    ' </Properties> ==========================================================

  End Class

End Namespace
