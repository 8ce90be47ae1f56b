Namespace Events

  ''' <summary>
  ''' Holds event categories, type names and levels. LEVEL_INFO, LEVEL_WARN and LEVEL_ERROR equal
  ''' EventLevel Information, Warning and Error; there is no constant for Success, which is 0.
  ''' </summary>
  Public Module EventConstants

    ''' <summary>
    ''' The category for application level events.
    ''' </summary>
    Public Const CATEGORY_APPLICATION As String = "Application"

    ''' <summary>
    ''' The category for security level events.
    ''' </summary>
    Public Const CATEGORY_SECURITY As String = "Security"

    ''' <summary>
    ''' The category for system level events.
    ''' </summary>
    Public Const CATEGORY_SYSTEM As String = "System"

    ''' <summary>
    ''' The type name for exception events.
    ''' </summary>
    Public Const [TYPE_EXCEPTION] As String = "Exception"

    ''' <summary>
    ''' The type name for login events.
    ''' </summary>
    Public Const [TYPE_USER_LOGIN] As String = "Login"

    ''' <summary>
    ''' The info level value.
    ''' </summary>
    Public Const LEVEL_INFO As Integer = 1

    ''' <summary>
    ''' The warning level value.
    ''' </summary>
    Public Const LEVEL_WARN As Integer = 2

    ''' <summary>
    ''' The error level value.
    ''' </summary>
    Public Const LEVEL_ERROR As Integer = 3

  End Module

End Namespace
