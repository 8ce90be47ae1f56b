' Turns data-tag results into output text. Convert first applies the tag URL's null-value rule.
' Encode then runs the encoder that the URL names, or DefaultEncoding when the URL names none,
' looked up in the Encoders table the constructor fills. A second Convert turns a DataTagException
' into an inline "[ERROR code: message]" marker, logging it first when the URL has debug enabled.
Imports System.Text
Imports System.Web
Imports Sydatra.Logging

''' <summary>Handles the conversion of data to textual representation, including all encoding.</summary>
Public Class DataHandler
    Protected Delegate Function Encoder(url As DataTagURL, str As String) As String

    Public Const ENCODING_HTML As String = "html"
    Public Const ENCODING_JAVASCRIPT As String = "js"
    Public Const ENCODING_URL As String = "url"
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of DataHandler)()

    Private _DefaultEncoding As String
    Public Property DefaultEncoding As String
        Get
            Return _DefaultEncoding
        End Get
        Set(value As String)
            _DefaultEncoding = value
        End Set
    End Property

    Protected ReadOnly Encoders As Dictionary(Of String, Encoder)

    ''' <summary>Constructs a new DataHandler</summary>
    Public Sub New()
        ' Keys ignore case, so a tag asking for "HTML" or "Js" finds the same encoder as the
        ' constants, and subclasses can add or replace entries through this protected field.
        Encoders = New Dictionary(Of String, Encoder)(StringComparer.OrdinalIgnoreCase)
        Encoders(ENCODING_HTML) = AddressOf EncodeHTML
        Encoders(ENCODING_JAVASCRIPT) = AddressOf EncodeJavaScript
        Encoders(ENCODING_URL) = AddressOf EncodeURL
    End Sub

    ''' <summary>Converts an object to its textual representation</summary>
    ''' <param name="url">The data tag URL</param>
    ''' <param name="obj">The object to convert</param>
    Public Overridable Function Convert(url As DataTagURL, obj As Object) As String
        ' A comma-separated null value gives its first part for a null object and its second for
        ' any other object, returned without encoding: "none,set" gives "set" for 5. A null value
        ' with no comma replaces only a null object, so any other object falls through to be
        ' encoded.
        If url.HasNullValue Then
            Dim nullValue As String = url.NullValue
            If nullValue Is Nothing Then
                If obj Is Nothing Then Return Nothing
            Else
                Dim values() = nullValue.Split(","c)
                If values.Length >= 2 Then
                    Return If(obj Is Nothing, values(0), values(1))
                ElseIf obj Is Nothing Then
                    Return nullValue
                End If
            End If
        ElseIf obj Is Nothing Then
            Return Nothing
        End If

        Dim str As String = obj.ToString()
        Return Encode(url, str)
    End Function

    ''' <summary>
    ''' Converts DataTagException to string for display as [ERROR code: message]
    ''' </summary>
    Public Overridable Function Convert(ex As DataTagException) As String
        If (ex.URL.IsDebugEnabled) Then Log.Warn("Failed to convert data tag!", ex)
        Return String.Format("[ERROR {0}: {1}]", ex.Code, ex.Message)
    End Function

    Protected Function Encode(url As DataTagURL, str As String) As String
        'encode the output
        Dim type As String = If(url.Encoding, Me.DefaultEncoding)
        If String.IsNullOrWhiteSpace(type) Then Return str

        Dim encoder As Encoder = Nothing
        If Not Encoders.TryGetValue(type, encoder) Then
            Throw New DataTagException(DataTagError.InvalidParameter, url, "Unrecognized encoding: '{0}'", type)
        Else
            ' An entry that is present but set to Nothing passes the text through unchanged, while
            ' an absent name is an InvalidParameter error.
            Return If(encoder Is Nothing, str, encoder.Invoke(url, str))
        End If
    End Function

    Private Function EncodeHTML(url As DataTagURL, str As String) As String
        ' CRLF is replaced before bare LF, so "a\r\nb" becomes "a<br/>b" with no stray CR left in
        ' front of the break.
        Return HttpUtility.HtmlEncode(str).Replace(ControlChars.CrLf, "<br/>").Replace(ControlChars.Lf, "<br/>")
    End Function

    Private Function EncodeJavaScript(url As DataTagURL, str As String) As String
        Return HttpUtility.JavaScriptStringEncode(str)
    End Function

    Private Function EncodeURL(url As DataTagURL, str As String) As String
        Return HttpUtility.UrlEncode(str)
    End Function

End Class
