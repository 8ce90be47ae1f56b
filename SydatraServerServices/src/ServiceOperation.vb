' Method aspect that traces each service operation's request and response, and turns an exception
' the operation throws into a ServiceResponse carrying a ServiceError. The callbacks of one call
' share a ServiceOperationState kept in MethodExecutionTag, and that state supplies the logger.
' Arguments and results are logged as contract XML. Properties marked NotLogged are cleared on a
' clone, so the real objects keep their values.
Imports Sydatra.Core.Internals
Imports Sydatra.Services
Imports Sydatra.Logging
Imports PostSharp.Aspects
Imports PostSharp.Extensibility
Imports PostSharp.Serialization

Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text

<PSerializable>
<MulticastAttributeUsage(AllowMultiple:=False, PersistMetaData:=True)>
Public Class ServiceOperation
  Inherits OnMethodBoundaryAspect

#Region " Methods "

  Public Overrides Sub OnEntry(args As MethodExecutionArgs)
    LogMethodEntry(args)
  End Sub

  Public Overrides Sub OnExit(args As MethodExecutionArgs)
    LogMethodExit(args)
  End Sub

  Public Overrides Sub OnException(args As MethodExecutionArgs)
    HandleException(args)
  End Sub

  Private Shared Sub HandleException(args As MethodExecutionArgs)
    Dim log = args.GetLog()
    Dim msg = $"{args.Method.Name} operation failed."
    Dim err = CreateError(args.Exception)
    ' Only negative codes are logged as errors here, such as the -1 given to exceptions that are
    ' not ServiceException.
    If err.Code < 0 Then
      log.Error(msg, args.Exception)
    End If
    Dim resp = CreateResponse(args, err)
    ' CreateResponse gives Nothing when the method is not a MethodInfo, for example a constructor;
    ' the exception is then logged and rethrown.
    If resp Is Nothing Then
      log.Error(msg, args.Exception)
    Else
      args.ReturnValue = resp
      ' FlowBehavior.Return swallows the exception and hands the error response back as the
      ' method's result.
      args.FlowBehavior = FlowBehavior.Return
    End If
  End Sub

  Private Shared Function CreateError(ex As Exception) As ServiceError
    Dim sex = TryCast(ex, ServiceException)
    If sex Is Nothing Then
      ' Any other exception maps to code -1 with its own message and no tags.
      Return New ServiceError(-1, ex.Message)
    End If
    Return sex.ToServiceError()
  End Function

  Private Shared Function CreateResponse(args As MethodExecutionArgs, Optional err As ServiceError = Nothing) As ServiceResponse
    Dim mtd = TryCast(args.Method, MethodInfo)
    If mtd Is Nothing Then Return Nothing
    Return ServiceResponse.Create(mtd.ReturnType, err)
  End Function

  Private Shared Sub LogMethodEntry(args As MethodExecutionArgs)
    Dim log = args.GetLog()
    If Not log.IsTraceEnabled Then
      If log.IsDebugEnabled Then log.Debug(args.Method.Name)
      Return
    End If
    args.MethodExecutionTag = log
    If args.Arguments.Count = 0 Then
      log.TraceFormat("{0} request: (no args)", args.Method.Name)
      Return
    End If
    ' Only the first argument is written as XML, and only when its runtime type is a data
    ' contract; the other arguments are listed from index 1.
    Dim arg As Object = args.Arguments.First()
    If arg IsNot Nothing Then
      Dim type = arg.GetType()
      If type.IsDefined(GetType(DataContractAttribute), True) OrElse type.IsDefined(GetType(CollectionDataContractAttribute), True) Then
        arg = GetLogObject(arg)
        'HACK Is there a way to "intercept" within an aspect? PostSharp (for VB at least) fails!
        Dim toXML = GetType(ContractSerializer).GetMethod("ToXML").MakeGenericMethod(type)
        ' ToXML is generic, so it is bound to the argument's runtime type by reflection.
        log.TraceFormat("{0} request: {1}{2}{3}", args.Method.Name, GetArgString(args, 1), Environment.NewLine, toXML.Invoke(Nothing, {arg, True}))
        Return
      End If
    End If
    log.TraceFormat("{0} request: {1}", args.Method.Name, GetArgString(args))
  End Sub

  Private Shared Sub LogMethodExit(args As MethodExecutionArgs)
    Dim log = args.GetLog()
    If log.IsTraceEnabled Then
      Dim resp = TryCast(args.ReturnValue, ServiceResponse)
      If resp Is Nothing Then
        log.TraceFormat("{0} response: [{1}]", args.Method.Name, args.ReturnValue)
      Else
        Dim data = resp.GetData()
        If data IsNot Nothing Then
          ' A new response is built so that its data can be a cleaned clone without altering the
          ' response actually returned.
          resp = CreateResponse(args, resp.Error)
          resp.SetData(GetLogObject(data))
        End If
          log.TraceFormat("{0} response:{1}{2}", args.Method.Name, Environment.NewLine, ContractSerializer.ToXML(resp, True))
      End If
    End If
  End Sub

  Private Shared Function GetLogObject(obj As Object) As Object
    Dim type = obj.GetType()
    ' Only types marked HasNotLogged are cloned; other objects are logged as they are.
    If type.IsDefined(GetType(HasNotLoggedAttribute)) Then
      'HACK Clone is being done purely to enable exclusion of properties from log
      obj = GetType(ContractSerializer).GetMethod("Clone").MakeGenericMethod(type).Invoke(Nothing, {obj})
      ClearNotLogged(obj)
    End If
    Return obj
  End Function

  Private Shared Sub ClearNotLogged(obj As Object)
    If obj Is Nothing Then Return
    Dim objType = obj.GetType()
    For Each prop In objType.GetProperties()
      Dim propType = prop.PropertyType
      If prop.IsDefined(GetType(NotLoggedAttribute)) Then
        prop.SetValue(obj, Nothing)
      ElseIf propType.Assembly = objType.Assembly Then
        ClearNotLogged(prop.GetValue(obj))
      End If
    Next
  End Sub

  Private Shared Function GetArgString(args As MethodExecutionArgs, Optional skip As Integer = 0) As String
    Dim pInfos = CType(args.Method, MethodInfo).GetParameters()
    ' count is a last index: three parameters give Min(2, 3) = 2 and indices 0 to 2, while skip 1
    ' with one parameter gives 0 and an empty result.
    Dim count = Math.Min(pInfos.Length - 1, args.Arguments.Count)
    Dim sb As New StringBuilder()
    For i As Integer = skip To count
      Dim pi = pInfos(i)
      sb.AppendLine()
      sb.Append(pi.Name).Append("=[")
      If pi.IsDefined(GetType(NotLoggedAttribute), True) Then
        sb.Append("n/a")
      Else
        sb.Append(args.Arguments(i))
      End If
      sb.Append("]")
    Next
    Return sb.ToString()
  End Function

#End Region

End Class

Friend Module MethodExecutionArgsExtensions

  <System.Runtime.CompilerServices.Extension> 
  Friend Function GetLog(args As MethodExecutionArgs) As ILog
    Return args.GetState().GetLog(args)
  End Function

  <System.Runtime.CompilerServices.Extension> 
  Friend Function GetState(args As MethodExecutionArgs) As ServiceOperationState
    ' The state is created once per invocation and stored in the tag, so later callbacks of that
    ' invocation reuse it.
    Dim state = TryCast(args.MethodExecutionTag, ServiceOperationState)
    If state Is Nothing Then
      state = New ServiceOperationState()
      args.MethodExecutionTag = state
    End If
    Return state
  End Function

End Module
