' Plain property bags holding a user's preferences for the UI, with XML formatting options grouped
' in their own object referenced from PreferencesUIO.
Imports LorroZa.Services.Personalization

Namespace Personalization

  Public Class XmlFormatSettingsUIO

    Public Property IndentChars As IndentChars

    Public Property IndentSpaces As Integer

    Public Property NewLineOnAttributes As Boolean

  End Class

  Public Class PreferencesUIO

    Public Property UserId As Integer

    Public Property IsAdmin As Boolean

    Public Property ExplorerAncestorDisplayMode As AncestorDisplayMode

    Public Property OpenLastViewedExplorerFolder As Boolean

    Public Property OnCreateBehavior As OnCreateBehavior

    Public Property OnOpenBehavior As OnOpenBehavior

    Public Property ScrollBarSize As Integer

    ''' <summary>
    ''' Not initialized here, so it is Nothing until a caller assigns it.
    ''' </summary>
    Public Property XmlFormatSettings As XmlFormatSettingsUIO

  End Class
End Namespace
