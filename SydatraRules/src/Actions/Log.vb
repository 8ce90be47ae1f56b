' Holds rule actions that write to the logging framework. LogAction picks a named logger at
' construction. "log" writes a formatted message at a chosen level, optionally with the currently
' active exception. "log-defined" lists the names defined in one scope, one category per log line,
' and reports when there are none.
Imports Sydatra.Logging
Imports Sydatra.Rules.Internals

Namespace Actions

    Friend MustInherit Class LogAction
        Inherits ActionBase

        Protected ReadOnly Log As ILog

        Protected Sub New(node As TreeNode)
            MyBase.New(node)
            ' The logger name comes from the node's "name" attribute. For example, no attribute
            ' gives the logger "Rules".
            Me.Log = LogManager.GetLogger(node.GetString("name", "Rules"))
        End Sub

    End Class ' LogAction

    Friend NotInheritable Class Log
        Inherits LogAction

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("log", 0, Int32.MaxValue, 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New Log(node)
            End Function

        End Class ' Factory

        Private ReadOnly Level As String
        Private ReadOnly LogEx As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' The level is lowercased once, so "WARN" and "warn" both select the warn branch.
            Me.Level = node.GetString("level", "info").ToLower()
            Me.LogEx = node.GetBoolean("ex", False)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim msg As String = If(ctx.Format(Node, Node.SubTerms), String.Empty)

            ' The active exception is attached only when "ex" is true; otherwise Nothing is passed
            ' to the logger.
            Dim ex As Exception = If(LogEx, ctx.Exceptions.GetActive(), Nothing)

            Select Case Level
                Case "debug"
                    Log.Debug(msg, ex)
                Case "info"
                    Log.Info(msg, ex)
                Case "warn"
                    Log.Warn(msg, ex)
                Case "error"
                    Log.[Error](msg, ex)
                ' Any unrecognised level, such as "trace", falls back to info instead of failing.
                Case Else
                    Log.Info(msg, ex)
            End Select

            Return Control.Continue
        End Function

    End Class ' Log


    Friend NotInheritable Class LogDefined
        Inherits LogAction

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("log-defined", 0, 0, 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New LogDefined(node)
            End Function

        End Class ' Factory

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            ' Each Log* helper returns True only if it wrote a line. One flag therefore decides
            ' whether the "Nothing is defined." message appears.
            Dim anything As Boolean = False
            Dim scope As Scope = GetScope(ctx)
            If LogProcedures(scope.Procedures) Then anything = True
            If LogFunctions(scope.Functions) Then anything = True
            If LogVariables(scope.Variables) Then anything = True
            If LogLists(scope.Lists) Then anything = True
            If LogTokens(scope.JTokens) Then anything = True
            If LogElements(scope.XElements) Then anything = True
            If Not anything Then Log.Info("Nothing is defined.")

            Return Control.Continue
        End Function

        Private Function GetScope(ctx As Context) As Scope
            ' A global node always reports the global scope. A local node uses the top of the
            ' scope stack when one is present and otherwise falls back to global.
            If Not Node.IsGlobal() Then
                Dim localScope As Scope = ctx.ScopeStack.Peek()
                If localScope IsNot Nothing Then
                    Log.Info("Local Scope:")
                    Return localScope
                End If
            End If
            Log.Info("Global Scope:")
            Return ctx.ScopeStack.GlobalScope
        End Function

        Private Function LogProcedures(map As ProcedureMap) As Boolean
            ' The map's value is read only after IsValueCreated is confirmed true, so listing
            ' names does not force an unused map into existence. An empty map is treated as
            ' undefined.
            If Not map.IsValueCreated OrElse map.Value.Count = 0 Then Return False
            Log.InfoFormat("Procedures: {0}", Join(map.Value.Keys))
            Return True
        End Function

        Private Function LogFunctions(map As FunctionMap) As Boolean
            If Not map.IsValueCreated OrElse map.Value.Count = 0 Then Return False
            Log.InfoFormat("Functions: {0}", Join(map.Value.Keys))
            Return True
        End Function

        Private Function LogVariables(map As VariableMap) As Boolean
            If Not map.IsValueCreated OrElse map.Value.Count = 0 Then Return False
            Log.InfoFormat("Variables: {0}", Join(map.Value.Keys))
            Return True
        End Function

        Private Function LogLists(map As ListTermMap) As Boolean
            If Not map.IsValueCreated OrElse map.Value.Count = 0 Then Return False
            Log.InfoFormat("Lists: {0}", Join(map.Value.Keys))
            Return True
        End Function

        Private Function LogTokens(map As JTokenMap) As Boolean
            If Not map.IsValueCreated OrElse map.Value.Count = 0 Then Return False
            Log.InfoFormat("JTokens: {0}", Join(map.Value.Keys))
            Return True
        End Function

        Private Function LogElements(map As XElementMap) As Boolean
            If Not map.IsValueCreated OrElse map.Value.Count = 0 Then Return False
            Log.InfoFormat("XElements: {0}", Join(map.Value.Keys))
            Return True
        End Function

        ''' <summary>
        ''' Keys are copied before sorting so the map itself is not reordered. For example, keys
        ''' {"b","a"} give "a, b".
        ''' </summary>
        Private Function Join(keys As IEnumerable(Of String)) As String
            Dim wrk As New List(Of String)(keys)
            wrk.Sort()
            Return String.Join(", ", wrk)
        End Function

    End Class ' LogDefined

End Namespace
