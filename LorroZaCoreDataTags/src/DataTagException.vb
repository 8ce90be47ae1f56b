Imports System.Runtime.Serialization
Imports Sydatra.Core

''' <summary>Represents an exception thrown during data tag processing</summary>
<Serializable()> _
Public Class DataTagException
    Inherits CoreException

    ''' <summary>
    ''' Stored as Integer so it round-trips through GetInt32. The DataTagError passed to the
    ''' constructors widens to it implicitly.
    ''' </summary>
    Private _Code As Integer
    Public ReadOnly Property Code As Integer
        Get
            Return _Code
        End Get
    End Property

    Private _URL As DataTagURL
    Friend ReadOnly Property URL As DataTagURL
        Get
            Return _URL
        End Get
    End Property

    Friend ReadOnly Property IsIgnored As Boolean
        Get
            ' Requires a URL. The constructors accept one unchecked, and a Nothing URL makes
            ' this and GetObjectData throw.
            Return URL.IsIgnored(Code)
        End Get
    End Property

    ''' <summary>Constructs a new DataTagException</summary>
    ''' <param name="code">The error code</param>
    ''' <param name="url">The DataTagURL being processed</param>
    ''' <param name="message">The exception message</param>
    Public Sub New(code As DataTagError, url As DataTagURL, message As String)
        ' Each constructor must set both the code and the URL, since IsIgnored and the error
        ' display read them.
        MyBase.New(message)
        _Code = code
        _URL = url
    End Sub

    ''' <summary>Constructs a new DataTagException</summary>
    ''' <param name="code">The error code</param>
    ''' <param name="url">The DataTagURL being processed</param>
    ''' <param name="format">The format specifier for the exception message</param>
    ''' <param name="args">The arguments for the exception message</param>
    Public Sub New(code As DataTagError, url As DataTagURL, format As String, ParamArray args() As Object)
        MyBase.New(format, args)
        _Code = code
        _URL = url
    End Sub

    ''' <summary>Constructs a new DataTagException</summary>
    ''' <param name="code">The error code</param>
    ''' <param name="url">The DataTagURL being processed</param>
    ''' <param name="innerEx">The inner exception</param>
    ''' <param name="message">The exception message</param>
    Public Sub New(code As DataTagError, url As DataTagURL, innerEx As Exception, message As String)
        MyBase.New(innerEx, message)
        _Code = code
        _URL = url
    End Sub

    ''' <summary>Constructs a new DataTagException</summary>
    ''' <param name="code">The error code</param>
    ''' <param name="url">The DataTagURL being processed</param>
    ''' <param name="innerEx">The inner exception</param>
    ''' <param name="format">The format specifier for the exception message</param>
    ''' <param name="args">The arguments for the exception message</param>
    Public Sub New(code As DataTagError, url As DataTagURL, innerEx As Exception, format As String, ParamArray args() As Object)
        MyBase.New(innerEx, format, args)
        _Code = code
        _URL = url
    End Sub

    ''' <summary>Serialization constructor.</summary>
    ''' <param name="info">The SerializationInfo that holds the serialized object data about the exception being thrown.</param>
    ''' <param name="context">The StreamingContext that contains contextual information about the source or destination.</param>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
        ' These keys must match those written by GetObjectData. The URL is rebuilt by
        ' reparsing its string form, so only what its ToString captures survives.
        _Code = info.GetInt32("Code")
        _URL = New DataTagURL(info.GetString("URL"))
    End Sub

    ''' <summary>Populates a SerializationInfo with the data needed to serialize the exception.</summary>
    ''' <param name="info">The SerializationInfo to populate with data.</param>
    ''' <param name="context">The destination (see StreamingContext) for this serialization.</param>
    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        ' Written before the base data under the names the serialization constructor reads
        ' back.
        info.AddValue("Code", Me.Code)
        info.AddValue("URL", Me.URL.ToString())
        MyBase.GetObjectData(info, context)
    End Sub

End Class
