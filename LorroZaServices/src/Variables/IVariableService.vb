Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks
Imports Sydatra.Services.Collections

Namespace Variables

    <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
    Public Interface IVariableService

        ''' <summary>
        ''' Codes run 1 to 5, with ScriptCompileFailed at 5; no code is 0.
        ''' </summary>
        Enum [Error]
            InvalidName = 1
            InvalidDescription
            InvalidValue
            VariableNotFound

            ScriptCompileFailed
        End Enum

#Region "Operations"

        <OperationContract()>
        Function AddVariable(ByVal var As VariableDTO) As ServiceResponse(Of Guid?)

        <OperationContract()>
        Function DeleteVariables(ByVal varIDs As GuidCollection) As ServiceResponse(Of TaskDTO)

        <OperationContract()>
        Function LoadVariable(ByVal varID As Guid) As ServiceResponse(Of VariableDTO)

        ''' <summary>
        ''' WCF rejects two operations named LoadVariable, so this overload must keep its distinct
        ''' name.
        ''' </summary>
        <OperationContract(Name:="LoadVariableByName")>
        Function LoadVariable(ByVal name As String) As ServiceResponse(Of VariableDTO)

        <OperationContract()>
        Function SaveVariable(ByVal var As VariableDTO) As ServiceResponse(Of TaskDTO)

#End Region

    End Interface

    ''' <summary>
    ''' Of the value types none is 0: System, the default value, is the type of a new system
    ''' variable before one is chosen. DateTime and Decimal are the Manage screens' other names.
    ''' </summary>
    Public Enum VariableType
        System = 0
        [Boolean] = 1
        [Date] = 2
        Number = 3
        [String] = 4
        DateTime = [Date]
        [Decimal] = Number
    End Enum
End Namespace
