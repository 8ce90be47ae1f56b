' Adds a numeric database error category to CoreException and translates SQL Server errors into
' it. ToErrorCode maps SqlException numbers to DatabaseError values. The nested Converter uses
' that mapping to pick ForeignKeyException, UniqueConstraintException or a plain
' DatabaseException. Code survives serialization through GetObjectData and the matching protected
' constructor.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports log4net
Imports NHibernate.Exceptions

<Serializable>
Public Class DatabaseException
  Inherits CoreException

#Region " Fields "

  Private Shared ReadOnly Log As ILog = LogManager.GetLogger (GetType (DatabaseException))
  ''' <summary>
  ''' Stays at its default of 0 with the message-only constructor. The other constructors set it
  ''' explicitly or from serialized data.
  ''' </summary>
  Private _Code As Integer

#End Region


#Region " Properties "

  Public ReadOnly Property Code() As Integer
    Get
      Return _Code
    End Get
  End Property

#End Region


#Region " Construction "

  Public Sub New (ByVal msg As String, ByVal ParamArray args As Object ())
    MyBase.New (msg, args)
  End Sub


  Public Sub New (ByVal innerEx As Exception, ByVal msg As String, ByVal ParamArray args As Object ())
    MyBase.New (innerEx, msg, args)
    ' The category is inferred from the inner exception, so an inner exception that is not a SQL
    ' error yields Unknown.
    _Code = CInt (ToErrorCode (innerEx))
  End Sub


  Public Sub New (ByVal code As DatabaseError, ByVal msg As String, ByVal ParamArray args As Object ())
    MyBase.New (msg, args)
    _Code = CInt (code)
  End Sub


  Public Sub New (ByVal code As DatabaseError, ByVal innerEx As Exception, ByVal msg As String, ByVal ParamArray args As Object ())
    MyBase.New (innerEx, msg, args)
    _Code = CInt (code)
  End Sub


  Protected Sub New (ByVal code As DatabaseError, ByVal info As AdoExceptionContextInfo)
    ' Uses the SqlException from the context as the inner exception and its message as the text,
    ' with no format arguments.
    MyClass.New (code, info.SqlException, info.Message)
  End Sub


  Protected Sub New (ByVal info As SerializationInfo, ByVal context As StreamingContext)
    MyBase.New (info, context)
    ' Reads the key that GetObjectData writes, so the two names must stay in step.
    _Code = info.GetInt32 ("Code")
  End Sub

#End Region


#Region " Methods "


  Public Overrides Sub GetObjectData (ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    info.AddValue ("Code", Me.Code)
    MyBase.GetObjectData (info, context)
  End Sub


  Public Shared Function ToErrorCode (ByVal ex As Exception) As DatabaseError
    ' Any exception that does not wrap a SqlException falls straight through to Unknown.
    Dim sqlex = TryCast (ADOExceptionHelper.ExtractDbException (ex), SqlException)
    If sqlex IsNot Nothing Then

      ' Several numbers share one category. For example, 2601 and 2627 both give
      ' UniqueConstraintViolation, which the Converter turns into a UniqueConstraintException.
      Select Case sqlex.Number

        Case 547 ' SqlServerError.REFERENCED
          Return DatabaseError.ForeignKeyViolation

        Case 911 '' Message: Database '%.*ls' does not exist. Make sure that the name is entered correctly.
          Return DatabaseError.DatabaseNotFound

        Case 1505
          Return DatabaseError.UniqueConstraintViolation

        Case 2601
          Return DatabaseError.UniqueConstraintViolation

        Case 2627 ' SqlServerError.CONSTRAINT_UNIQUE
          Return DatabaseError.UniqueConstraintViolation

        Case 2705
          Return DatabaseError.DuplicateObjectName

        Case 2714
          Return DatabaseError.DuplicateObjectName

        Case 2812 '' Message: Could not find stored procedure '%.*ls'.
          Return DatabaseError.ProcedureNotFound

        Case 15335
          Return DatabaseError.DuplicateObjectName

        Case Else
          ' Unmapped numbers are logged at warn level, but only when debug logging is enabled, and
          ' then fall through to Unknown.
          If Log.IsDebugEnabled Then Log.WarnFormat ("Unexpected SQL error: {0} ({1})", sqlex.Number, sqlex.Message)

      End Select

    End If

    Return DatabaseError.Unknown
  End Function


#End Region


#Region " Converters "

  Friend NotInheritable Class Converter
    Implements ISQLExceptionConverter


    Public Function Convert (ByVal info As AdoExceptionContextInfo) As Exception Implements ISQLExceptionConverter.Convert

      ' info.SqlException is the exception NHibernate caught. The switch below only decides which
      ' subclass to construct.
      Dim code = ToErrorCode (info.SqlException)

      Select Case code

        Case DatabaseError.ForeignKeyViolation
          Return New ForeignKeyException (info)

        Case DatabaseError.UniqueConstraintViolation
          Return New UniqueConstraintException (info)

        Case Else
          Return New DatabaseException (code, info)

      End Select

    End Function


  End Class

#End Region

End Class
