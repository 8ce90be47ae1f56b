' Error raised for malformed expression text; it takes either a plain message or a format string
' with arguments, both passed on to CoreException.
Imports Sydatra.Core


Namespace Expressions


  Public NotInheritable Class SyntaxException
    Inherits Sydatra.Core.CoreException


    Public Sub New(message As String)

      MyBase.New(message)

    End Sub

    Public Sub New(format As String, ParamArray args() As Object)

      MyBase.New(format, args)

    End Sub

  End Class


End Namespace
