' Declares the WCF service contract for custom theme colors. Its seven operations add, delete,
' load, save, list, export and import colors, and each returns a ServiceResponse, typed where data
' comes back. The contract also nests its error codes.
Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Collections

Namespace Themes
<System.ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
Public Interface ICustomColorService

#Region "Enumerations"

    ''' <summary>
    ''' These members have no explicit values, so they number from zero in declaration order:
    ''' InvalidID is 0 and WorkDirectoryNotSet is 6.
    ''' </summary>
    Enum [Error]
        InvalidID
        InvalidName
        InvalidCategory
        InvalidDescription
        ColorNotFound
        InvalidExtension
        WorkDirectoryNotSet
    End Enum

#End Region

#Region "Methods - Serial Service"

    <OperationContract()> _
    Function AddColor(ByVal color As ThemeColorDTO) As ServiceResponse

    <OperationContract()> _
    Function DeleteColors(ByVal colorIDs As StringCollection) As ServiceResponse

    <OperationContract()> _
    Function LoadColor(ByVal colorID As String) As ServiceResponse(Of ThemeColorDTO)

    <OperationContract()> _
    Function SaveColor(ByVal color As ThemeColorDTO) As ServiceResponse

    <OperationContract()> _
    Function ListColors() As ServiceResponse(Of CustomColorCollection)

    <OperationContract()>
    Function ExportColors() As ServiceResponse(Of Sydatra.Services.Contracts.ExportResponse)

    <OperationContract()>
    Function ImportColors(filePath As String) As ServiceResponse

#End Region

End Interface
End Namespace
