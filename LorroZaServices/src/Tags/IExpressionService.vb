Imports System.ServiceModel
Imports Sydatra.Services

Namespace Tags

    ''' <summary>
    ''' Contract for expression management.
    ''' </summary>
    <ServiceContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public Interface IExpressionService

        ''' <summary>
        ''' Add a new expression.
        ''' </summary>
        ''' <param name="exp">Expression to add, ID will be populated by the service.</param>
        ''' <returns>The ID of the newly created expression.</returns>
        ''' <remarks>
        ''' Possible errors:
        ''' <para>Error.InvalidName - Blank name</para>
        ''' <para>Error.InvalidDescription - Blank description</para>
        ''' <para>Error.InvalidExpression - Blank expression</para>
        ''' </remarks>
        <OperationContract()>
        Function AddExpression(ByVal exp As ExpressionDTO) As ServiceResponse(Of Guid?)

        ''' <summary>
        ''' Delete an expression(s).
        ''' </summary>
        ''' <param name="req">Delete request.</param>
        <OperationContract()>
        Function DeleteExpressions(ByVal req As DeleteRequest) As ServiceResponse(Of Guid?)

        ''' <summary>
        ''' Loads an expression.
        ''' </summary>
        ''' <param name="expID">ID of expression to load.</param>
        ''' <returns>Expression, or error if failed (expression not found error).</returns>
        ''' <remarks>Errors:
        ''' <para>Error.ExpressionNotFound - Expression not found with the given ID.</para>
        ''' </remarks>
        <OperationContract()>
        Function LoadExpression(ByVal expID As Guid) As ServiceResponse(Of ExpressionDTO)

        ''' <summary>
        ''' Loads an expression.
        ''' </summary>
        ''' <param name="name">Name of expression to load.</param>
        ''' <returns>Expression, or error if failed (expression not found error).</returns>
        ''' <remarks>Errors:
        ''' <para>Error.ExpressionNotFound - Expression not found with the given name.</para>
        ''' </remarks>
        <OperationContract(Name:="LoadExpressionByName")>
        Function LoadExpression(ByVal name As String) As ServiceResponse(Of ExpressionDTO)

        ''' <summary>
        ''' Saves an expression.
        ''' </summary>
        ''' <param name="exp">DTO of the expression to save.</param>
        ''' <remarks>
        ''' Errors:
        ''' <para>Error.ExpressionNotFound - Expression not found with the given ID.</para>
        ''' <para>Error.InvalidName - Blank name</para>
        ''' <para>Error.InvalidDescription - Blank description</para>
        ''' </remarks>
        <OperationContract()>
        Function SaveExpression(ByVal exp As ExpressionDTO) As ServiceResponse

        ''' <summary>
        ''' Gets all folders and expressions of the given <paramref name="entTypeID"/>, recursively.
        ''' </summary>
        ''' <param name="entTypeID">ID of EntityTypeDTO to get folders for.</param>
        ''' <returns>FolderExpressionCollection of folders and expressions of given EntityTypeDTO.</returns>
        ''' <remarks>
        ''' Possible errors:
        ''' <para>Error.EntityTypeNotFound - The specified entity type was not found.</para>
        ''' </remarks>
        <OperationContract()>
        Function GetAllFolderExpressions(ByVal entTypeID As Integer) As ServiceResponse(Of FolderExpressionCollection)

        ''' <summary>
        ''' Gets only the folders and expressions of the given <paramref name="parentID"/>.
        ''' </summary>
        ''' <param name="entTypeID">ID of EntityTypeDTO to get folders for.</param>
        ''' <param name="parentID">ID of parent folder, Nothing if only root level folders are wanted.</param>
        ''' <returns>FolderExpressionCollection of folders and expressions of given parent folder.</returns>
        ''' <remarks>
        ''' Possible errors:
        ''' <para>Error.EntityTypeNotFound - The specified entity type was not found.</para>
        ''' <para>Error.FolderNotFound - The specified parent folder was not found.</para>
        ''' </remarks>
        <OperationContract()>
        Function GetFolderExpressions(ByVal entTypeID As Integer, ByVal parentID As Integer?) As ServiceResponse(Of FolderExpressionCollection)

        ''' <summary>
        ''' Assign multiple folders and expressions in a batch.
        ''' </summary>
        ''' <param name="req">The request.</param>
        <OperationContract()>
        Function AssignExpressions(ByVal req As ExpressionAssignmentCollection) As ServiceResponse

        ''' <summary>
        ''' The brackets let the keyword Error serve as the type name, so callers write
        ''' IExpressionService.Error, as the remarks above do. Numbering starts at 1, so the enum's
        ''' default value 0 matches no member and never reads as a real error code.
        ''' </summary>
        Enum [Error]
            ''' <summary>
            ''' Every member carries an explicit number, so reordering or inserting members leaves
            ''' existing codes unchanged. A new code should take a fresh number instead of reusing
            ''' one. InvalidName and InvalidDescription are listed for both AddExpression and
            ''' SaveExpression.
            ''' </summary>
            InvalidName = 1
            InvalidDescription = 2
            ''' <summary>
            ''' InvalidExpression is listed only for AddExpression, not for SaveExpression.
            ''' </summary>
            InvalidExpression = 3
            ''' <summary>
            ''' Listed for both LoadExpression overloads, by ID and by name, and for SaveExpression
            ''' when the ID matches no expression.
            ''' </summary>
            ExpressionNotFound = 4
            ExpressionInUse = 5
            EntityTypeNotFound = 6
            ''' <summary>
            ''' Listed only for GetFolderExpressions, where it concerns the parent folder. A
            ''' parentID of Nothing asks for root-level folders.
            ''' </summary>
            FolderNotFound = 7
        End Enum

    End Interface

End Namespace
