' Raised by DatabaseException.Converter for foreign key violations, with Code fixed to
' ForeignKeyViolation. The protected constructor restores the exception during deserialization.
Imports System.Runtime.Serialization
Imports log4net
Imports NHibernate.Exceptions

<Serializable>
Public NotInheritable Class ForeignKeyException
  Inherits DatabaseException

#Region " Construction "

  Friend Sub New (ByVal info As AdoExceptionContextInfo)
    MyBase.New (DatabaseError.ForeignKeyViolation, info)
  End Sub


  Protected Sub New (ByVal info As SerializationInfo, context As StreamingContext)
    MyBase.New (info, context)
  End Sub

#End Region

End Class
