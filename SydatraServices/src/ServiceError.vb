Imports System.Runtime.Serialization
Imports Sydatra.Services.Collections

'''
''' Represents an error within a service call.
'''
<DataContract(Namespace:=ServicesNamespace)>
Public NotInheritable Class ServiceError

    ''' <summary> Holds the exception code </summary>
    Friend Const EXCEPTION_CODE As Integer = -1

    ''' <summary> Gets or sets the error code </summary>
    <DataMember()>
    Public Property Code As Integer

    ''' <summary> Gets or sets the error message </summary>
    <DataMember()>
    Public Property Message As String

    ''' <summary> Gets a value indicating whether this instance is exception. </summary>
    Public ReadOnly Property IsException As Boolean
        Get
            ' Only code -1, as produced for handled client exceptions, counts as an exception.
            Return Me.Code = EXCEPTION_CODE
        End Get
    End Property

    '''
    ''' Gets/sets the tags.
    '''
    <DataMember()>
    Public Property Tags As New TagCollection()

    ''' <summary>
    ''' Not public, so callers always supply a code and a message.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary> Initializes a new instance of the <see cref="ServiceError"/> class. </summary>
    ''' <param name="code">The code.</param>
    ''' <param name="message">The message.</param>
    Public Sub New(code As Integer, message As String)
        Me.Code = code
        Me.Message = message
    End Sub

    ''' <summary> Initializes a new instance of the <see cref="ServiceError"/> class. </summary>
    ''' <param name="code">The code.</param>
    ''' <param name="format">The message format.</param>
    ''' <param name="args">The message arguments.</param>
    Public Sub New(code As Integer, format As String, ParamArray args As Object())
        Me.Code = code
        ' String.Format throws FormatException when format refers to an index beyond args.
        Me.Message = String.Format(format, args)
    End Sub

    '''
    ''' Adds the tag.
    '''
    Public Function AddTag(key As String, val As Object) As ServiceError
        ' Returns this instance so tags can be chained onto the constructor call.
        Me.Tags(key) = val
        Return Me
    End Function

    '''
    ''' Adds the tags.
    '''
    Public Function AddTags(tags As IDictionary(Of String, Object)) As ServiceError
        ' A null dictionary adds nothing and is not an error.
        If tags Is Nothing Then
            Return Me
        End If
        For Each kvp As KeyValuePair(Of String, Object) In tags
            Me.Tags(kvp.Key) = kvp.Value
        Next
        Return Me
    End Function

End Class
