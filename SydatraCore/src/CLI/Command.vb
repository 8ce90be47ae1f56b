Imports Sydatra.Logging

Namespace CLI

    ''' <summary>
    ''' A command of a command-line tool: it takes its switches and arguments, and runs. A command
    ''' may hold sub-commands, chosen by the first argument, and a default one for when none is
    ''' named.
    ''' </summary>
    Public MustInherit Class Command

        Private ReadOnly Commands As New Dictionary(Of String, Command)(StringComparer.OrdinalIgnoreCase)

        Protected ReadOnly Log As ILog = LogManager.GetLogger(Me)

        ''' <summary>
        ''' Gets or sets the command that runs when the command line names none
        ''' </summary>
        Protected Property [Default] As Command

        ''' <summary>
        ''' Adds a sub-command under its name
        ''' </summary>
        Protected Sub Add(name As String, cmd As Command, isDefault As Boolean)
            Commands.Add(name, cmd)
            If isDefault Then [Default] = cmd
        End Sub

        ''' <summary>
        ''' Runs the sub-command that the first argument names, or the default one
        ''' </summary>
        Protected Sub Process(clp As YACLParser)
            Dim args As IEnumerator(Of String) = clp.Arguments.GetEnumerator()
            Dim cmd As Command = [Default]
            If args.MoveNext() AndAlso Not Commands.TryGetValue(args.Current, cmd) Then
                Throw New CommandException("Unknown command: {0}", args.Current)
            End If
            If cmd Is Nothing Then Throw New CommandException("No command given.")
            cmd.Init(clp, args)
            cmd.Exec(clp)
        End Sub

        ''' <summary>
        ''' Reads the switches and the arguments that follow the command's name
        ''' </summary>
        Protected Overridable Sub Init(clp As YACLParser, args As IEnumerator(Of String))
        End Sub

        ''' <summary>
        ''' Prepares what the command needs, then executes it
        ''' </summary>
        Protected Overridable Sub Exec(clp As YACLParser)
            Execute(clp)
        End Sub

        Protected MustOverride Sub Execute(clp As YACLParser)

        ''' <summary>
        ''' Gets the connection string that the switches give for the application
        ''' </summary>
        Protected Shared Function GetConnectionString(clp As YACLParser, appName As String) As String
            Dim builder As New ConnectionStringBuilder(appName)
            builder.Init(clp)
            Return builder.GetConnectionString()
        End Function

#Region " Console "

        ''' <summary>
        ''' Shows the prompt and reads a line; a required answer is asked again until it is not blank
        ''' </summary>
        Public Shared Function ReadLine(required As Boolean, prompt As String, ParamArray args As Object()) As String
            Do
                Console.Write(prompt, args)
                Dim s = Console.ReadLine()
                If s Is Nothing Then Throw New CommandException("No more input.")
                If Not required OrElse Not String.IsNullOrWhiteSpace(s) Then Return s
            Loop
        End Function

        ''' <summary>
        ''' Waits for one of the given keys and returns it
        ''' </summary>
        Public Shared Function ReadKey(ParamArray keys As ConsoleKey()) As ConsoleKey
            Do
                Dim info = Console.ReadKey(True)
                If keys.Contains(info.Key) Then
                    Console.WriteLine(info.KeyChar)
                    Return info.Key
                End If
            Loop
        End Function

        ''' <summary>
        ''' Waits for a yes or a no
        ''' </summary>
        Public Shared Function Confirm() As Boolean
            Return ReadKey(ConsoleKey.Y, ConsoleKey.N) = ConsoleKey.Y
        End Function

        Public Shared Function ConfirmExit() As Boolean
            Console.WriteLine()
            Console.Write("Exit? (y/n) ")
            Return Confirm()
        End Function

        ''' <summary>
        ''' Shows the message, or a plain one, and waits for a key
        ''' </summary>
        Public Shared Sub Pause(message As String)
            Console.WriteLine()
            Console.Write(If(message, "Press any key to continue ..."))
            Console.ReadKey(True)
            Console.WriteLine()
        End Sub

#End Region

    End Class

End Namespace
