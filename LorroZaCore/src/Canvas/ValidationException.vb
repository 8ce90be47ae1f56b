Namespace Canvas

    ''' <summary>
    ''' A value entered on a canvas is not valid; the message is formatted with its arguments.
    ''' </summary>
    Public Class ValidationException
        Inherits Exception

        Public Sub New(msg As String)
            MyBase.New(msg)
        End Sub

        Public Sub New(msg As String, ParamArray args As Object())
            MyBase.New(String.Format(msg, args))
        End Sub

    End Class

End Namespace
