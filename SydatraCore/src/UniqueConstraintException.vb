Imports System.Runtime.Serialization
Imports log4net
Imports NHibernate.Exceptions

''' <summary>
''' Raised for errors 1505, 2601 and 2627; the code is always UniqueConstraintViolation.
''' </summary>
<Serializable>
Public NotInheritable Class UniqueConstraintException
  Inherits DatabaseException

#Region " Construction "

  ''' <summary>
  ''' Friend, so only this assembly creates it.
  ''' </summary>
  Friend Sub New (ByVal info As AdoExceptionContextInfo)
    MyBase.New (DatabaseError.UniqueConstraintViolation, info)
  End Sub


  Protected Sub New (ByVal info As SerializationInfo, context As StreamingContext)
    MyBase.New (info, context)
  End Sub

#End Region

End Class
