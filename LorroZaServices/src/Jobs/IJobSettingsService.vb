Imports Sydatra.Services.Collections
Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Jobs
  ''' <summary>
  ''' Provides a set of methods for managing global settings for jobs.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IJobSettingsService

#Region " Enumerations "

    ''' <summary>
    ''' The members are unnumbered, so InvalidExpression is 0, the default of the type, and
    ''' InvalidRunAs is 1. The same names in IJobService's Error are 16 and 4, so numeric values do
    ''' not match between the two.
    ''' </summary>
    Enum [Error]
      InvalidExpression
      InvalidRunAs
    End Enum

#End Region

#Region " SETTINGS SERVICES "

    ''' <summary>
    ''' Loads the global settings for jobs.
    ''' </summary>
    <OperationContract()>
    Function LoadSettings() As ServiceResponse(Of JobSettingsDTO)

    ''' <summary>
    ''' Saves the global settings for jobs.
    ''' </summary>
    <OperationContract()>
    Function SaveSettings(settings As JobSettingsDTO) As ServiceResponse

#End Region

#Region " EXPRESSION SERVICES "

    ''' <summary>
    ''' Loads the list of job expressions.
    ''' </summary>
    <OperationContract()>
    Function LoadExpressions() As ServiceResponse(Of JobExpressionCollection)

    ''' <summary>
    ''' Saves the job expressions.
    ''' </summary>
    <OperationContract()>
    Function SaveExpressions(expressions As JobExpressionCollection) As ServiceResponse

    ''' <summary>
    ''' Indicates whether the expression is valid.
    ''' </summary>
    <OperationContract()>
    Function ValidateExpression(expression As String) As ServiceResponse(Of String)

    ''' <summary>
    ''' Gets the next set of fire times for the expression.
    ''' </summary>
    <OperationContract()>
    Function GetFireTimes(expression As String, count As Integer) As ServiceResponse(Of DateCollection)

#End Region

  End Interface
End Namespace
