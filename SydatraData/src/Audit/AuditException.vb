#Region "Imports"

Imports System.Runtime.Serialization

#End Region

Namespace Audit
    ''' <summary>
    ''' Represents a database audit error.
    ''' </summary>
    <Serializable>
    Public Class AuditException
        Inherits DatabaseException

#Region "Constructors"
        ''' <summary>
        ''' Initializes a new instance of the <see cref="AuditException" /> class.
        ''' </summary>
        ''' <param name="innerEx">The wrapped exception.</param>
        ''' <param name="message">The explanation.</param>
        Public Sub New( innerEx As Exception,
                        message As String )
            ' This overload has no DatabaseError code. Audit uses it for failures other than
            ' SqlException.
            MyBase.New( innerEx, message )
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AuditException" /> class.
        ''' </summary>
        ''' <param name="innerEx">The inner exception.</param>
        ''' <param name="format">A composite format string explaining the reason for the exception.</param>
        ''' <param name="args">The objects to format.</param>
        ''' <exception cref="FormatException">
        ''' <paramref name="format" /> is invalid or the number of objects in <paramref name="args" />
        ''' is different than the number of format items in <paramref name="format" />.
        ''' </exception>
        Public Sub New( innerEx As Exception,
                        format As String, ParamArray args As Object() )
            ' The base builds the message from format and args, so a mismatch between them raises
            ' FormatException here.
            MyBase.New( innerEx, format, args )
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AuditException" /> class.
        ''' </summary>
        ''' <param name="code">The error code.</param>
        ''' <param name="innerEx">The inner exception.</param>
        ''' <param name="message">The error message.</param>
        Public Sub New( code As DatabaseError,
                        innerEx As Exception,
                        message As String )
            ' Audit passes the code from DatabaseException.ToErrorCode, together with the resource
            ' message chosen for that code.
            MyBase.New( code, innerEx, message )
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AuditException" /> class.
        ''' </summary>
        ''' <param name="code">The error code.</param>
        ''' <param name="innerEx">The inner exception.</param>
        ''' <param name="format">A composite format string explaining the reason for the exception.</param>
        ''' <param name="args">The objects to format.</param>
        ''' <exception cref="FormatException">
        ''' <paramref name="format" /> is invalid or the number of objects in <paramref name="args" />
        ''' is different than the number of format items in <paramref name="format" />.
        ''' </exception>
        Public Sub New( code As DatabaseError,
                        innerEx As Exception,
                        format As String, ParamArray args As Object() )
            ' This combines an error code with a formatted message. The same FormatException rules
            ' apply as in the overload without a code.
            MyBase.New( code, innerEx, format, args )
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AuditException"/> class with serialized data.
        ''' </summary>
        ''' <param name="info">The object that holds the serialized object data.</param>
        ''' <param name="context">The contextual information about the source or destination.</param>
        ''' <exception cref="ArgumentNullException"><paramref name="info"/> is <c>null</c>.</exception>
        ''' <exception cref="SerializationException">The class name is <c>null</c> or <see cref="HResult"/> is zero (0).</exception>
        Protected Sub New( info As SerializationInfo, context As StreamingContext )
            ' This lets the exception be rebuilt when deserialized, as the Serializable attribute
            ' requires. All restored state comes from the base class.
            MyBase.New( info, context )
        End Sub
#End Region
    End Class
End Namespace
