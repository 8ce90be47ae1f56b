' Two sealed DatabaseException subtypes whose code is fixed by their type. They are built inside
' the assembly from NHibernate context info, as the Converter does, and they keep the protected
' constructors that serialization needs to rebuild them.
Imports System.Runtime.Serialization
Imports NHibernate.Exceptions

<Serializable()> _
Public NotInheritable Class ForeignKeyException
    Inherits DatabaseException


    ' Constructors

    Friend Sub New(ByVal info As AdoExceptionContextInfo)
        MyBase.New(DatabaseError.ForeignKeyViolation, info)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub


End Class

<Serializable()> _
Public NotInheritable Class UniqueConstraintException
    Inherits DatabaseException


    ' Constructors

    Friend Sub New(ByVal info As AdoExceptionContextInfo)
        MyBase.New(DatabaseError.UniqueConstraintViolation, info)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub


End Class
