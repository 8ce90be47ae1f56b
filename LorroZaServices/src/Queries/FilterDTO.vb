Imports System.Runtime.Serialization

Namespace Queries

  ''' <summary>
  ''' Defines a filter.
  ''' </summary>
  <DataContract(Name:="Filter", Namespace:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class FilterDTO

    ' <Properties> ===========================================================
#Region "Properties"
#Region "Id"
    ''' <summary>
    ''' Gets or sets the filter identifier.
    ''' </summary>
    ''' <value>The filter identifier.</value>
    <DataMember()> _
    Public Property Id() As Guid
#End Region

#Region "ColumnId"
    ''' <summary>
    ''' Gets or sets the column unique identifier.
    ''' </summary>
    ''' <value>The column uniuque identifier.</value>
    <DataMember()> _
    Public Property ColumnId() As String
#End Region

#Region "ColumnName"
    ''' <summary>
    ''' Gets or sets the column name.
    ''' </summary>
    ''' <value>The column name.</value>
    <DataMember()> _
    Public Property ColumnName() As String
#End Region

#Region "ScalarFunctionId"
    ''' <summary>
    ''' Gets or sets the scalar function unique identifier.
    ''' </summary>
    ''' <value>The scalar function unique identifier.</value>
    <DataMember()> _
    Public Property ScalarFunctionId() As String
#End Region

#Region "ScalarFunctionName"
    ''' <summary>
    ''' Gets or sets the scalar function name.
    ''' </summary>
    ''' <value>The scalar function name.</value>
    <DataMember()> _
    Public Property ScalarFunctionName() As String
#End Region

#Region "IsEnabled"
    ''' <summary>
    ''' Indicates whether the condition and it's descendants are complete and applicable for execution.
    ''' </summary>
    <DataMember()> _
    Public Property IsEnabled() As Boolean
#End Region

#Region "OperatorId"
    ''' <summary>
    ''' Gets or sets the operator identifier.
    ''' </summary>
    ''' <value>The operator identifier.</value>
    <DataMember()> _
    Public Property OperatorId() As Integer = 0
#End Region

#Region "OperatorName"
    ''' <summary>
    ''' Gets or sets the operator name.
    ''' </summary>
    ''' <value>The operator name.</value>
    <DataMember()> _
    Public Property OperatorName() As String
#End Region

#Region "AutoValueId"
    ''' <summary>
    ''' Gets or sets the auto value unique identifier.
    ''' </summary>
    ''' <value>The auto value unique identifier.</value>
    <DataMember()> _
    Public Property AutoValueId() As String
#End Region

#Region "AutoValueName"
    ''' <summary>
    ''' Gets or sets the auto value name.
    ''' </summary>
    ''' <value>The auto value name.</value>
    <DataMember()> _
    Public Property AutoValueName() As String
#End Region

#Region "Value"
    ''' <summary>
    ''' Gets or sets the value.
    ''' </summary>
    ''' <value>The value.</value>
    <DataMember()> _
    Public Property Value() As Object
#End Region

#Region "Verse"
    ''' <summary>
    ''' Gets or sets the verse.
    ''' </summary>
    ''' <value>The verse.</value>
    <DataMember()> _
    Public Property Verse() As String
#End Region
#End Region
    ' </Properties> ==========================================================

  End Class
End Namespace
