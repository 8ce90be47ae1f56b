' Defines the exception raised while a rule runs. Its four constructors mirror
' RuleCompileException's public ones and forward to RuleException, so the two kinds of failure
' differ only by type.
Imports Sydatra.Rules.Internals

''' <summary>
''' Rule execution exception.
''' </summary>
Public Class RuleExecuteException
  Inherits RuleException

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

End Class
