Namespace CLI

    ''' <summary>
    ''' Yet another command line parser: switches such as <c>/q</c> or <c>-db:Name</c> (the value
    ''' after a colon or an equals sign), and the positional arguments between them.
    ''' </summary>
    Public NotInheritable Class YACLParser

        Private ReadOnly Switches As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Gets the arguments that are no switches, in their order
        ''' </summary>
        Public ReadOnly Property Arguments As New List(Of String)

        ''' <summary>
        ''' Parses the command line of this process
        ''' </summary>
        Public Sub New()
            Me.New(Environment.GetCommandLineArgs().Skip(1).ToArray())
        End Sub

        ''' <summary>
        ''' Parses the given arguments
        ''' </summary>
        Public Sub New(args As String())
            For Each arg In args
                If arg.Length > 1 AndAlso (arg(0) = "/"c OrElse arg(0) = "-"c) Then
                    Dim body = arg.TrimStart("-"c).Substring(If(arg(0) = "/"c, 1, 0))
                    Dim sep = body.IndexOfAny({":"c, "="c})
                    Dim name = If(sep < 0, body, body.Substring(0, sep))
                    ' An absolute path such as /tmp/files is an argument, not a switch.
                    If Not name.Contains("/") Then
                        Switches(name) = If(sep < 0, String.Empty, body.Substring(sep + 1))
                        Continue For
                    End If
                End If
                Arguments.Add(arg)
            Next
        End Sub

        ''' <summary>
        ''' Gets whether the switch was given
        ''' </summary>
        Default Public ReadOnly Property Item(name As String) As Boolean
            Get
                Return Switches.ContainsKey(name)
            End Get
        End Property

        ''' <summary>
        ''' Gets the value of the switch, or the default when it was not given or has no value
        ''' </summary>
        Public Function GetString(name As String, def As String) As String
            Dim value As String = Nothing
            If Switches.TryGetValue(name, value) AndAlso value.Length > 0 Then Return value
            Return def
        End Function

    End Class

End Namespace
