' Exception raised when an audit procedure call fails: a serializable DatabaseException whose
' constructors pass everything to the base, with or without a DatabaseError code. The protected
' constructor restores it during deserialization.
Imports System.Linq.Expressions
Imports log4net
Imports NHibernate

Namespace Internals
   <Serializable()>
   Public Class AuditException
      Inherits DatabaseException

#Region " Constructors "

      Public Sub New(innerEx As Exception, msg As String, ParamArray args As Object())
         MyBase.New(innerEx, msg, args)
      End Sub

      Public Sub New(code As DatabaseError, innerEx As Exception, msg As String, ParamArray args As Object())
         MyBase.New(code, innerEx, msg, args)
      End Sub

      Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
         MyBase.New(info, context)
      End Sub

#End Region

   End Class
End Namespace
