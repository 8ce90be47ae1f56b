' Defines the exception raised when a rule fails to compile. The public constructors forward to
' RuleException, with or without a syntax node and an inner exception. Rollup wraps a failure from
' compiling a referenced script, copying that failure's error, script name and line into TARGET_*
' tags on the new exception.
Imports Sydatra.Rules.Internals

''' <summary>
''' Rule compilation exception.
''' </summary>
Public Class RuleCompileException
  Inherits RuleException

  ''' <summary>
  ''' Tag keys for the failing target's details, kept apart from the script tags so nested compiles
  ''' cannot overwrite them.
  ''' </summary>
  Private Const TARGET_ERROR As String = "TargetError"
  Private Const TARGET_NAME As String = "TargetName"
  Private Const TARGET_LINE As String = "TargetLine"

  Public Sub New(ByVal msg As String, ByVal ParamArray args() As Object)
    MyBase.New(msg, args)

  End Sub

  Public Sub New(ByVal innerEx As Exception, ByVal msg As String, ByVal ParamArray args() As Object)
    MyBase.New(innerEx, msg, args)
  End Sub

  Public Sub New(ByVal node As SyntaxTreeNode, ByVal msg As String, ByVal ParamArray args() As Object)
    MyBase.New(node, msg, args)
  End Sub

  Public Sub New(ByVal node As SyntaxTreeNode, ByVal innerEx As Exception, ByVal msg As String, ByVal ParamArray args() As Object)
    MyBase.New(node, innerEx, msg, args)
  End Sub

  ''' <summary>
  ''' For failures with no syntax node: the message is formatted here, and the script name and
  ''' optional line are stored as tags.
  ''' </summary>
  Friend Sub New(ByVal innerEx As Exception, ByVal name As String, ByVal line As Integer?, ByVal msg As String, ByVal ParamArray args() As Object)
    MyBase.New(innerEx, String.Format(msg, args))

    SetScriptTags(name, line)
  End Sub

  ''' <summary>
  ''' Deep compile of referenced rule failed. Add some context to the error message.
  ''' </summary>
  Public Shared Function Rollup(ByVal node As SyntaxTreeNode, ByVal inner As RuleCompileException, ByVal target As String) As RuleCompileException

    ' Sanity check
    If Not inner.Tags.ContainsKey(RuleException.SCRIPT_NAME) Then Return New RuleCompileException(node, inner, inner.Message)

    ' Build the error
    Dim ret As New RuleCompileException(node, inner, "Error in target script or one of its references.")

    ' Capture the error and target script context (since deep compile can drill down and overwrite these tags)
    Dim error_message As Object = Nothing
    Dim error_script As Object = Nothing
    Dim error_line As Object = Nothing

    ' Add the tags
    If inner.Tags.TryGetValue(TARGET_ERROR, error_message) Then
      ret.Tags.Add(TARGET_ERROR, error_message)
    Else
      ret.Tags.Add(TARGET_ERROR, inner.Message)
    End If

    If inner.Tags.TryGetValue(TARGET_NAME, error_script) Then
      ret.Tags.Add(TARGET_NAME, error_script)
    Else
      ret.Tags.Add(TARGET_NAME, target)
    End If

    If inner.Tags.TryGetValue(TARGET_LINE, error_line) Then
      ret.Tags.Add(TARGET_LINE, error_line)
    ElseIf inner.Tags.TryGetValue(SCRIPT_LINE, error_line) Then
      ret.Tags.Add(TARGET_LINE, error_line)
    End If

    Return ret
  End Function

End Class
