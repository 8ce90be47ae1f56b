' Looks up a localized error message for a type and numeric code in resources embedded in this
' assembly, then renders it from Markdown to HTML with CommonMark. Both GetMessage overloads
' forward to Resolve. Resolve derives a resource base name from the type's namespace and reads the
' key built from the type name and the code. If that yields nothing it falls back first to the
' caller's default and then to GENERIC_ERR_MESSAGE. Every result, fallback included, passes
' through FormatMessage, so callers receive HTML rather than raw text.
Imports System.Resources
Public Class ResourceMessage

    Public Const DEFAULT_ERR_MESSAGE As String = "DEFAULT_ERR_MESSAGE"
    Public Const GENERIC_ERR_MESSAGE As String = "An error has occured. Contact your system administrator."

    Public Shared Function GetMessage(Of T)(ByVal errorCode As Integer, Optional ByVal defaultMessage As String = Nothing) As String
        Return Resolve(GetType(T), errorCode, defaultMessage)
    End Function
    Public Shared Function GetMessage(ByVal serviceContractType As Type, _
                                      ByVal errorCode As Integer, _
                                      Optional ByVal defaultMessage As String = Nothing) As String
        Return Resolve(serviceContractType, errorCode, defaultMessage)
    End Function

    Public Shared Function FormatMessage(ByVal message As String) As String
        Return CommonMark.CommonMarkConverter.Convert(message)
    End Function

    Public Shared Function FormatMessage(ByVal message As String, _
                                         Optional ByVal parameterObject As Object = Nothing) As String

        Return FormatMessage(message)
    End Function

    Public Shared Function Resolve(ByVal type As System.Type, _
                                   ByVal errorCode As Integer, _
                                   Optional ByVal defaultMessage As String = Nothing) As String

        Dim manager As ResourceManager = Nothing
        Dim message As String = Nothing

        ' Without a type no manager is built, so message stays Nothing and the fallbacks below
        ' decide the result.
        If type IsNot Nothing Then
            manager = New ResourceManager(GetResourceSource(type), GetType(ResourceMessage).Assembly)
        End If
        If manager IsNot Nothing Then
            message = GetResourceString(manager, type, errorCode)
        End If
        ' Whitespace-only text counts as missing, both from the resource and from the default.
        If String.IsNullOrWhiteSpace(message) Then
            message = defaultMessage
        End If
        If String.IsNullOrWhiteSpace(message) Then
            message = GENERIC_ERR_MESSAGE
        End If

        Return FormatMessage(message)
    End Function

    Private Shared Function GetResourceSource(ByVal type As Type) As String
        ' A type in LorroZa.Services.Security gives
        ' LorroZa.Web.Resources.LorroZa_Services_Security as the base name.
        Return String.Format("{0}.{1}", GetType(ResourceMessage).Namespace, type.Namespace.Replace(".", "_"))
    End Function
    Private Shared Function GetResourceString(ByVal manager As ResourceManager, ByVal type As System.Type, ByVal id As String) As String
        Dim message As String = String.Empty
        Dim messageKey As String = String.Format("{0}_{1}", type.Name, id)

        Try
            message = manager.GetString(messageKey)
        Catch ex As Exception
        End Try
        Return message
    End Function
    ''' <summary>
    ''' For type Login and code 42 the key is Login_42; any lookup exception is swallowed, and a
    ''' missing key yields Nothing, so both lead Resolve to its fallbacks.
    ''' </summary>
    Private Shared Function GetResourceString(ByVal manager As ResourceManager, ByVal type As System.Type, ByVal errorCode As Integer) As String
        Dim message As String = String.Empty
        Dim messageKey As String = String.Format("{0}_{1}", type.Name, errorCode.ToString)

        Try
            message = manager.GetString(messageKey)
        Catch ex As Exception
        End Try
        Return message
    End Function
End Class
