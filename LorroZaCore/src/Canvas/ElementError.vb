Namespace Canvas

    ''' <summary>
    ''' An error that an element reports about itself or one of its components; the message is
    ''' formatted with its arguments.
    ''' </summary>
    Public NotInheritable Class ElementError

        Public Property Code As Integer
        Public Property ComponentID As Guid?
        Public Property Message As String
        Public Property Recoverable As Boolean

        Public Sub New(msg As String, ParamArray args As Object())
            Me.New(Nothing, 0, msg, args)
        End Sub

        Public Sub New(code As Integer, msg As String, ParamArray args As Object())
            Me.New(Nothing, code, msg, args)
        End Sub

        Public Sub New(id As Guid, msg As String, ParamArray args As Object())
            Me.New(id, 0, msg, args)
        End Sub

        Public Sub New(id As Guid?, code As Integer, msg As String, ParamArray args As Object())
            Me.ComponentID = id
            Me.Code = code
            Me.Message = If(args Is Nothing OrElse args.Length = 0, msg, String.Format(msg, args))
        End Sub

    End Class

End Namespace
