Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Namespace Expressions
  ''' <summary>
  ''' Provides a set of methods for managing expressions.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IExpressionService

#Region " Expression SERVICES "

    ''' <summary>
    ''' InvalidName is set to 1, so 0 is not a member and an unset value names no error. The rest
    ''' count on from there: InvalidDescription is 2 and FolderNotFound is 7.
    ''' </summary>
    Enum [Error]
      InvalidName = 1
      InvalidDescription
      InvalidExpression
      ''' <summary>
      ''' ExpressionNotFound is 4 here but 12 in IExplorerModelService's Error. Each nested Error is
      ''' its own type, so a value has meaning only against the enum it came from.
      ''' </summary>
      ExpressionNotFound
      ExpressionInUse
      EntityTypeNotFound
      FolderNotFound
    End Enum

    ''' <summary>
    ''' Adds a new expression.
    ''' </summary>
    <OperationContract()>
    Function AddExpression(exp As ExpressionDTO) As ServiceResponse(Of Guid?)

    ''' <summary>
    ''' Deletes one or more expressions.
    ''' </summary>
    <OperationContract()>
    Function DeleteExpressions(req As DeleteRequest) As ServiceResponse(Of TaskDTO)

    ''' <summary>
    ''' Loads an expression by unique identifier.
    ''' </summary>
    <OperationContract()>
    Function LoadExpression(expID As Guid) As ServiceResponse(Of ExpressionDTO)

    ''' <summary>
    ''' Loads an expression by name.
    ''' </summary>
    <OperationContract(Name:="LoadExpressionByName")>
    Function LoadExpression(name As String) As ServiceResponse(Of ExpressionDTO)

    ''' <summary>
    ''' Saves changes to an expression.
    ''' </summary>
    <OperationContract()>
    Function SaveExpression(exp As ExpressionDTO) As ServiceResponse

#End Region

#Region " Assignment SERVICES "

    ''' <summary>
    ''' Assigns expressions to entity type folders.
    ''' </summary>
    <OperationContract()>
    Function AssignExpressions(req As ExpressionAssignmentCollection) As ServiceResponse

#End Region

#Region " Folder Expression SERVICES "

    ''' <summary>
    ''' Gets the expressions that are assigned to an entity type.
    ''' </summary>
    <OperationContract()>
    Function GetAllFolderExpressions(entTypeID As Integer) As ServiceResponse(Of FolderExpressionCollection)

    ''' <summary>
    ''' Gets the expressions that are assigned to a set of folders.
    ''' </summary>
    <OperationContract()>
    Function GetFolderExpressions(entTypeID As Integer, parentID As Integer?) As ServiceResponse(Of FolderExpressionCollection)

#End Region

#Region " Reference SERVICES "

    ''' <summary>
    ''' Gets the references to an expression.
    ''' </summary>
    <OperationContract()>
    Function GetReferences(expID As Guid) As ServiceResponse(Of ExpressionReferencesDTO)

#End Region

  End Interface
End Namespace
