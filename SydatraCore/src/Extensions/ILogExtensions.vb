' Adds trace-level helpers to log4net's ILog, which has no trace methods of its own. Each call
' formats the message with String.Format and passes it straight to the underlying logger at
' Level.Trace.
Imports System.Reflection
Imports log4net
Imports log4net.Core

Namespace Extensions
   Public Module ILogExtensions

#Region " Methods "

      <System.Runtime.CompilerServices.Extension()>
      Public Function IsTraceEnabled(log As ILog) As Boolean
         Return log.Logger.IsEnabledFor(Level.Trace)
      End Function

      <System.Runtime.CompilerServices.Extension()>
      Public Sub Trace(log As ILog, ex As Exception, msg As String, ParamArray args As Object())
         ' This module's type is passed as the stack boundary, so log4net reports the caller's
         ' location rather than this helper's.
         log.Logger.Log(MethodBase.GetCurrentMethod.DeclaringType, Level.Trace, String.Format(msg, args), ex)
      End Sub

      <System.Runtime.CompilerServices.Extension()>
      Public Sub TraceFormat(log As ILog, msg As String, ParamArray args As Object())
         log.Logger.Log(MethodBase.GetCurrentMethod.DeclaringType, Level.Trace, String.Format(msg, args), Nothing)
      End Sub

#End Region

   End Module
End Namespace
