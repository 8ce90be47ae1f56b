' Wraps database failures in an exception that carries a numeric DatabaseError code, either given
' by the caller or derived from an inner exception through ToErrorCode. The nested Converter plugs
' into NHibernate as an ISQLExceptionConverter. It maps each ADO exception to a code, builds
' ForeignKeyException or UniqueConstraintException for those two codes, and a plain
' DatabaseException for any other. The code is kept across serialization under the key "Code".
Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports System.Text
Imports Sydatra.Core
Imports Sydatra.Logging
Imports NHibernate.Exceptions

<Serializable()> _
Public Class DatabaseException
    Inherits CoreException

    ' Fields

    Private _Code As Integer
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of DatabaseException)()

    ' Properties

    Public ReadOnly Property Code() As Integer
        Get
            Return Me._Code
        End Get
    End Property

    ' Constructors

    Public Sub New(ByVal message As String)
        ' Constructors that take neither a code nor an inner exception leave Code at 0.
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal format As String, ByVal ParamArray args As Object())
        MyBase.New(format, args)
    End Sub

    Public Sub New(ByVal innerEx As Exception, ByVal message As String)
        MyBase.New(innerEx, message)
        ' The code comes from the inner exception: a wrapped SqlException numbered 547 gives
        ' ForeignKeyViolation, and anything unrecognised gives Unknown.
        Me._Code = CType(DatabaseException.ToErrorCode(innerEx), Integer)
    End Sub

    Public Sub New(ByVal innerEx As Exception, ByVal format As String, ByVal ParamArray args As Object())
        MyBase.New(innerEx, format, args)
        Me._Code = CType(DatabaseException.ToErrorCode(innerEx), Integer)
    End Sub

    Public Sub New(ByVal code As DatabaseError, ByVal message As String)
        MyBase.New(message)
        Me._Code = code
    End Sub

    Public Sub New(ByVal code As DatabaseError, ByVal format As String, ByVal ParamArray args As Object())
        MyBase.New(format, args)
        Me._Code = code
    End Sub

    Public Sub New(ByVal code As DatabaseError, ByVal innerEx As Exception, ByVal message As String)
        MyBase.New(innerEx, message)
        Me._Code = code
    End Sub

    Public Sub New(ByVal code As DatabaseError, ByVal innerEx As Exception, ByVal format As String, ByVal ParamArray args As Object())
        MyBase.New(innerEx, format, args)
        Me._Code = code
    End Sub

    Protected Sub New(ByVal code As DatabaseError, ByVal info As AdoExceptionContextInfo)
        ' Uses the SQL exception held in the context info as the inner exception, and the
        ' context's message as the message.
        Me.New(code, info.SqlException, info.Message)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        ' Reads back the value that GetObjectData stores under "Code", so both must use the same
        ' key.
        Me._Code = info.GetInt32("Code")
    End Sub

    ' Methods

    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        info.AddValue("Code", Me.Code)
        MyBase.GetObjectData(info, context)
    End Sub

    Public Shared Function ToErrorCode(ByVal ex As Exception) As DatabaseError
        ' Extract SQL Server error
        Dim e = TryCast(ADOExceptionHelper.ExtractDbException(ex), SqlException)

        ' ExtractDbException searches the exception chain for the database exception. TryCast
        ' gives Nothing for errors from other providers, and those fall through to Unknown.
        If e IsNot Nothing Then
            ' Several SQL Server numbers share one category: 1505, 2601 and 2627 all become
            ' UniqueConstraintViolation, and 2705, 2714 and 15335 all become DuplicateObjectName.
            Select Case e.Number
                Case 547
                    Return DatabaseError.ForeignKeyViolation
                Case 911 ' database not found
                    Return DatabaseError.DatabaseNotFound
                Case 1505 ' unable to create constraint
                    Return DatabaseError.UniqueConstraintViolation
                Case 2601
                    Return DatabaseError.UniqueConstraintViolation
                Case 2627
                    Return DatabaseError.UniqueConstraintViolation
                Case 2705 ' column name already exists
                    Return DatabaseError.DuplicateObjectName
                Case 2714 ' object already exists
                    Return DatabaseError.DuplicateObjectName
                Case 2812 ' stored procedure not found
                    Return DatabaseError.ProcedureNotFound
                Case 15335 ' name already in use
                    Return DatabaseError.DuplicateObjectName
                ' An unlisted number is logged as a warning, but only when debug logging is
                ' enabled. It then leaves the Select and reaches the Unknown default.
                Case Else
                    ' Unexpected SQL Server error
                    If Log.IsDebugEnabled Then Log.WarnFormat("Unexpected SQL error: {0} ({1})", e.Number, e.Message)
            End Select
        End If

        ' Return a default
        Return DatabaseError.Unknown
    End Function

    ' Nested Types

    Friend NotInheritable Class Converter
        Implements ISQLExceptionConverter


        ' Methods

        Public Function Convert(ByVal info As AdoExceptionContextInfo) As Exception Implements ISQLExceptionConverter.Convert
            ' The SQL exception is mapped once. Two codes get dedicated subtypes that callers can
            ' catch by type, and every other code, Unknown included, becomes a DatabaseException
            ' with that code.
            Dim code As DatabaseError = DatabaseException.ToErrorCode(info.SqlException)
            Select Case code
                Case DatabaseError.ForeignKeyViolation
                    Return New ForeignKeyException(info)
                Case DatabaseError.UniqueConstraintViolation
                    Return New UniqueConstraintException(info)
            End Select

            Return New DatabaseException(code, info)
        End Function

    End Class

End Class
