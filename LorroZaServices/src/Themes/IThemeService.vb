' Declares the WCF contract for creating, copying, deleting, loading, saving, enabling, importing
' and exporting themes, for editing their colors, and for choosing the theme each ThemeScope uses.
' Every operation replies with a ServiceResponse wrapper, which is typed when it carries a value.
' ImportTheme and UpdateColors hand back a TaskDTO instead of a direct result.
Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks

Namespace Themes
    ''' <summary>
    ''' Provides methods for working with application themes
    ''' </summary>
    <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
    Public Interface IThemeService

        ''' <summary>
        ''' Error is bracketed because it is a Visual Basic keyword. Only the first member is
        ''' numbered, so each later one takes the previous value plus one: ThemeNotFound is 4 and
        ''' WorkDirectoryNotSet is 10. Inserting a member mid-list renumbers every member after it.
        ''' </summary>
        Enum [Error] As Integer
            InvalidName = 0
            InvalidDescription
            InvalidEditorTheme
            ColorIsRequired
            ThemeNotFound
            ThemeNotDeletable
            ThemeCannotBeDisabled
            ThemeAlreadyExists
            ThemeNotImportable
            InvalidExtension
            WorkDirectoryNotSet
        End Enum

#Region "Manage Themes"

        ''' <summary>
        ''' The nullable Guid lets a response carry no identifier at all, and CopyTheme's reply has
        ''' the same shape.
        ''' </summary>
        <OperationContract()>
        Function AddTheme(theme As ThemeDTO) As ServiceResponse(Of Guid?)

        <OperationContract()>
        Function CopyTheme(themeID As Guid, name As String) As ServiceResponse(Of Guid?)

        <OperationContract()>
        Function DeleteTheme(themeID As Guid) As ServiceResponse

        <OperationContract()>
        Function LoadTheme(themeID As Guid) As ServiceResponse(Of ThemeDTO)

        <OperationContract()>
        Function SaveTheme(theme As ThemeDTO) As ServiceResponse

        <OperationContract()>
        Function SetEnabled(themeID As Guid, enabled As Boolean) As ServiceResponse

#Region "Import / Export"

        <OperationContract()>
        Function ExportTheme(themeID As Guid) As ServiceResponse(Of ExportResponse)

        <OperationContract()>
        Function ImportTheme(req As ThemeImportRequest) As ServiceResponse(Of TaskDTO)

#Region "Colors"

        <OperationContract()>
        Function ResetColors(themeID As Guid) As ServiceResponse

        <OperationContract()>
        Function UpdateColors(themeID As Guid, text As String) As ServiceResponse(Of TaskDTO)
#End Region

#End Region

#End Region

#Region "Utilities"

        <OperationContract()>
        Function GetColors() As ServiceResponse(Of ThemeColorCollection)

        <OperationContract()>
        Function GetColorValues(themeID As Guid) As ServiceResponse(Of String)

        <OperationContract()>
        Function ListThemes(enabledOnly As Boolean) As ServiceResponse(Of ThemeCollection)

        <OperationContract()>
        Function GetSettings() As ServiceResponse(Of ThemeSettingsDTO)

        <OperationContract()>
        Function GetTheme(req As GetThemeRequest) As ServiceResponse(Of ThemeDTO)

        ''' <summary>
        ''' Because the Guid is nullable, a scope can be sent without any theme identifier.
        ''' </summary>
        <OperationContract()>
        Function SetTheme(scope As ThemeScope, themeID As Guid?) As ServiceResponse
#End Region

    End Interface

    ''' <summary>
    ''' The members are unnumbered, so Hub is 0, Manage 1, Canvas 2 and Designer 3.
    ''' </summary>
    Public Enum ThemeScope
        Hub
        Manage
        Canvas
        Designer
    End Enum
End Namespace
