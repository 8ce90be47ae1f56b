Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports NHibernate.Engine
Imports NHibernate.Exceptions
Imports Sydatra.Data

Public Class DatabaseExceptionTests

    ''' <summary>
    ''' SqlException has no public constructor: this builds one as SqlClient does for a server error.
    ''' </summary>
    Private Shared Function SqlError(number As Integer) As SqlException
        ' SqlError, SqlErrorCollection and SqlException's factory are all internal, so they are
        ' reached through reflection with these flags.
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' The internal constructor is picked by its count of nine parameters. Only the error
        ' number changes between calls; the other arguments just have to match the parameter
        ' types.
        Dim err = GetType(SqlError).GetConstructors(flags).Single(Function(c) c.GetParameters().Length = 9).
            Invoke({number, CByte(1), CByte(16), "server", "error " & number, "proc", 1, 0UI, Nothing})
        ' The parameterless internal constructor, which gives an empty collection that the next
        ' line fills.
        Dim errors = GetType(SqlErrorCollection).GetConstructor(flags, Nothing, Type.EmptyTypes, Nothing).Invoke(Nothing)
        GetType(SqlErrorCollection).GetMethod("Add", flags).Invoke(errors, {err})
        ' The static internal CreateException turns the collection into the SqlException that is
        ' returned.
        Return CType(GetType(SqlException).GetMethod("CreateException", BindingFlags.NonPublic Or BindingFlags.Static, Nothing,
                                                     {GetType(SqlErrorCollection), GetType(String)}, Nothing).Invoke(Nothing, {errors, "11.0"}), SqlException)
    End Function

    ''' <summary>
    ''' Each row pairs a SQL Server error number with the category ToErrorCode must return for it. A
    ''' number outside the mapped set, such as 50000, must come back as Unknown.
    ''' </summary>
    <Theory>
    <InlineData(547, DatabaseError.ForeignKeyViolation)>
    <InlineData(911, DatabaseError.DatabaseNotFound)>
    <InlineData(2627, DatabaseError.UniqueConstraintViolation)>
    <InlineData(2714, DatabaseError.DuplicateObjectName)>
    <InlineData(2812, DatabaseError.ProcedureNotFound)>
    <InlineData(50000, DatabaseError.Unknown)>
    Public Sub SqlServerErrorNumbersMapToTheirCategory(number As Integer, expected As DatabaseError)
        Assert.Equal(expected, DatabaseException.ToErrorCode(SqlError(number)))
    End Sub

    <Fact>
    Public Sub TheSqlErrorIsFoundInsideWrappersAndOtherFailuresAreUnknown()
        ' ADOException keeps the SqlException as its inner exception. Number 2601 is not among the
        ' theory's rows but must still map to UniqueConstraintViolation, so ToErrorCode has to
        ' look inside the wrapper.
        Dim wrapped As New NHibernate.ADOException("could not insert", SqlError(2601))

        Assert.Equal(DatabaseError.UniqueConstraintViolation, DatabaseException.ToErrorCode(wrapped))
        ' An exception that holds no SqlException at all maps to Unknown.
        Assert.Equal(DatabaseError.Unknown, DatabaseException.ToErrorCode(New InvalidOperationException()))
    End Sub

    <Fact>
    Public Sub NHibernateConvertsFailuresThroughTheConfiguredConverter()
        Factory.Init()
        ' The converter configured on the session factory, the same one NHibernate uses when a
        ' command fails.
        Dim converter = CType(SessionManager.GetFactory(), ISessionFactoryImplementor).SQLExceptionConverter

        Dim fk = ADOExceptionHelper.Convert(converter, SqlError(547), "could not delete")
        Dim unique = ADOExceptionHelper.Convert(converter, SqlError(2627), "could not insert")
        Dim other = ADOExceptionHelper.Convert(converter, SqlError(2812), "could not execute")

        ' A foreign key failure becomes a ForeignKeyException and a unique failure a
        ' UniqueConstraintException. Any other failure becomes a plain DatabaseException whose
        ' integer Code holds the category.
        Assert.Equal(DatabaseError.ForeignKeyViolation, CType(Assert.IsType(Of ForeignKeyException)(fk).Code, DatabaseError))
        Assert.IsType(Of UniqueConstraintException)(unique)
        Assert.Equal(DatabaseError.ProcedureNotFound, CType(Assert.IsType(Of DatabaseException)(other).Code, DatabaseError))
    End Sub

    <Fact>
    Public Sub TheCategorySurvivesSerialization()
        Dim ex As New DatabaseException(DatabaseError.DuplicateObjectName, "exists")
        ' The round trip passes only if Code is part of the serialized state, not just the base
        ' Exception's fields.
        Dim formatter As New BinaryFormatter()
        Using stream As New MemoryStream()
            formatter.Serialize(stream, ex)
            ' Rewind the stream so deserialization reads from the first byte written.
            stream.Position = 0
            Dim copy = DirectCast(formatter.Deserialize(stream), DatabaseException)
            Assert.Equal(CInt(DatabaseError.DuplicateObjectName), copy.Code)
        End Using
    End Sub

End Class
