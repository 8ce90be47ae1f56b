' Writes a formatted message to a named logger at a chosen level. The constructor reads level, ex
' and name once and fetches the logger, so these attributes are fixed per node. Execute formats
' the message on each run and, when ex is true, attaches the context's active exception.
Imports System
Imports Logging = Sydatra.Logging
Imports Sydatra.Rules.Internals

Namespace Library

    Friend NotInheritable Class Log
        Inherits ActionBase

        Private ReadOnly Level As String
        Private ReadOnly LogEx As Boolean
        Private ReadOnly Logger As Logging.ILog

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            ' Level is lowercased so the Select Case below also matches values such as "DEBUG" or
            ' "Warn". The default level is info.
            Level = node.GetString("level", "info").ToLower
            LogEx = node.GetBoolean("ex", False)
            Logger = Logging.LogManager.GetLogger(node.GetString("name", "Rules"))
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim message As String = If(ctx.Format(Node, Node.SubTerms), String.Empty)
            ' When ex is off, Nothing is passed as the exception argument.
            Dim ex As Exception = If(LogEx, ctx.Exceptions.GetActive, Nothing)
            Select Case Level
                Case "debug"
                    Logger.Debug(message, ex)
                Case "info"
                    Logger.Info(message, ex)
                Case "warn"
                    Logger.Warn(message, ex)
                Case "error"
                    Logger.[Error](message, ex)
                ' Unknown level values, such as "trace", fall back to Info instead of failing.
                Case Else
                    Logger.Info(message, ex)
            End Select
            Return Control.Continue
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("log", 0, Int32.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New Log(node)
            End Function

        End Class

    End Class

End Namespace
