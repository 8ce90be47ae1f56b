' Runs a canvas's rule script, fills in its variables, and then refreshes the content's dynamics
' and dynamic hash. Apply first runs ExecuteRules, which executes the script's rule set against an
' EntityContext and copies the resulting values into state.Context. It then runs UpdateVariables,
' which clears each canvas variable and refills it from a tag expression, a stored system variable
' or that state.Context. SetValue converts each found value to the variable's declared type and
' pushes it into the canvas context. Rule and lookup failures are rethrown as ServiceException.
Imports Sydatra.Core.Internals
Imports Sydatra.Logging
Imports Sydatra.Rules
Imports Sydatra.Server.Services
Imports LorroZa.Core
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Variables
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Variables

Namespace Services.Canvas

    ''' <summary>
    ''' Applies dynamic state to a canvas.
    ''' </summary>
    Friend NotInheritable Class CanvasDynamics

        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of CanvasDynamics)()

        ''' <summary>
        ''' Private constructor, thou shalt not create instances of this class.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The order matters: UpdateVariables reads state.Context, which ExecuteRules rebuilds, and
        ''' the content's dynamics and hash are refreshed only once the variables hold their new
        ''' values. When req is Nothing, no event name or request context reaches the rules.
        ''' </summary>
        Friend Shared Sub Apply(ByVal ctx As ICanvasContext, ByVal state As CanvasState, Optional ByVal req As DocumentRequest = Nothing)
            ExecuteRules(ctx, state, req)
            UpdateVariables(ctx, state)
            state.Content.UpdateDynamics()
            state.Content.UpdateHashDynamic()
        End Sub

        Private Shared Sub ExecuteRules(ByVal ctx As ICanvasContext, ByVal state As CanvasState, ByVal req As DocumentRequest)

            ' With no script assigned, no rules run and state.Context is left as it was, so
            ' context variables can only resolve if it was already set.
            If state.Content.Script.ScriptID IsNot Nothing Then

                ' GetRuleSet can return Nothing, in which case execution and the copy-back are
                ' skipped.
                Dim ruleSet = GetRuleSet(state.Content.Script.ScriptID.Value)

                If ruleSet IsNot Nothing Then
                    If Log.IsDebugEnabled Then Log.DebugFormat("Executing '{0}' rules ...", ruleSet.ScriptName)

                    'Execute the ruleset ...
                    Dim context As EntityContextArgs = New EntityContextArgs With {.EntityID = ctx.EntityID, .RowID = ctx.RowID, .Parent = ctx.Parent}
                    If req IsNot Nothing Then
                        context.EventName = req.EventName
                        context.Context = req.Context
                    End If

                    ' Only list canvases pass their extension ID to the rules.
                    If state.Document.Type = CanvasType.List Then context.ListExtensionID = state.Document.ExtensionID

                    Dim ec As EntityContext = New EntityContext(context)
                    ' Both branches report INTERNAL_ERROR. A RuleException keeps its tags, while
                    ' any other exception keeps only its message.
                    Try
                        ruleSet.Execute(ec)
                    Catch e As RuleException
                        Throw New ServiceException(ServiceException.INTERNAL_ERROR, e.Message).AddTags(e.Tags)
                    Catch e As Exception
                        Throw New ServiceException(ServiceException.INTERNAL_ERROR, e.Message)
                    End Try

                    If Log.IsDebugEnabled Then Log.DebugFormat("'{0}' rules executed.", ruleSet.ScriptName)

                    'Copy context vars back to state ...
                    state.Context = New ContextVariableMap
                    ' A fresh map replaces state.Context on every run, so keys from an earlier run
                    ' don't linger. Every entry in ec.Values is copied, including Nothing values.
                    For Each kvp In ec.Values
                        state.Context(kvp.Key) = kvp.Value
                    Next

                End If

            End If

        End Sub

        ''' <summary>
        ''' Lookup failures are reported as EXECUTE_FAILED, unlike execution failures in
        ''' ExecuteRules. Only non-rule exceptions are logged as a warning here.
        ''' </summary>
        Private Shared Function GetRuleSet(ByVal scriptID As Guid) As RuleSet
            Try
                Return RuleSetCache.Instance.GetRuleSet(scriptID)
            Catch e As RuleException
                Throw New ServiceException(ServiceException.EXECUTE_FAILED, e.Message).AddTags(e.Tags)
            Catch e As Exception
                Log.Warn("GetRuleSet Failed!", e)
                Throw New ServiceException(ServiceException.EXECUTE_FAILED, e.Message)
            End Try
        End Function

        Private Shared Sub UpdateVariables(ByVal ctx As ICanvasContext, ByVal state As CanvasState)

            ' A canvas without variables skips the debug log as well.
            If state.Content.Variables.Count = 0 Then
                Exit Sub
            End If

            If Log.IsDebugEnabled Then Log.Debug("Updating canvas variables ...")

            For Each cvar In state.Content.Variables
                ' Clearing first means a nullable variable with no source value ends as Nothing
                ' instead of keeping the previous value. In that case SetValue is not reached, so
                ' ctx.SetVariable is not called for it.
                cvar.Value = Nothing
                Select Case cvar.Source
                    Case VariableSource.Local : UpdateLocalVariable(ctx, cvar)
                    Case VariableSource.System : UpdateSystemVariable(ctx, cvar)
                    Case VariableSource.Context : UpdateContextVariable(ctx, cvar, state)
                    ' An unknown source aborts the loop, leaving the remaining variables cleared.
                    Case Else : Throw New ServiceException(2, "Unknown variable source: {0}", cvar.Source)
                End Select
            Next

        End Sub

        Private Shared Sub UpdateContextVariable(ByVal ctx As ICanvasContext, ByVal cvar As CanvasVariable, ByVal state As CanvasState)

            ' Context variables depend on a rule script having populated state.Context.
            If state.Context Is Nothing Then
                Throw New ServiceException(2, "A rule script must be assigned to this canvas to populate context variable: {0}", cvar.Name)
            End If

            Dim obj As Object = Nothing
            ' A missing key and a Nothing value are handled alike: an error for a non-nullable
            ' variable, and the variable is left as Nothing when nullable.
            If Not state.Context.TryGetValue(cvar.Name, obj) Then
                If Not cvar.IsNullable Then
                    Throw New ServiceException(2, "Context variable not found: {0}", cvar.Name)
                End If
                Exit Sub
            End If
            If obj Is Nothing Then
                If Not cvar.IsNullable Then
                    Throw New ServiceException(2, "Context variable is null: {0}", cvar.Name)
                End If
                Exit Sub
            End If

            SetValue(ctx, cvar, obj)

        End Sub

        Private Shared Sub UpdateLocalVariable(ByVal ctx As ICanvasContext, ByVal cvar As CanvasVariable)

            Dim defaultValue As String = Nothing
            ' When ReplaceTags returns False, defaultValue holds the failure text that goes into
            ' the exception. On success it holds the resolved text.
            If Not ctx.ReplaceTags(cvar.LocalValue, defaultValue) Then
                Throw New ServiceException(2, "{0}: {1}", cvar.Name, defaultValue)
            End If

            ' Whitespace-only text counts as empty, so a result of "  " leaves a nullable variable
            ' as Nothing.
            If String.IsNullOrWhiteSpace(defaultValue) Then
                If Not cvar.IsNullable Then
                    Throw New ServiceException(2, "Local variable is null: {0}", cvar.Name)
                End If
                Exit Sub
            End If

            SetValue(ctx, cvar, defaultValue)

        End Sub

        Private Shared Sub UpdateSystemVariable(ByVal ctx As ICanvasContext, ByVal cvar As CanvasVariable)

            Dim sysVar As SystemVariable = SystemVariable.Load(cvar.SystemVariableID.Value)
            If sysVar Is Nothing Then
                Throw New ServiceException(2, "System variable not found: {0}", cvar.Name)
            End If

            'IMPORTANT - Updates cached name ...
            cvar.SystemVariableName = sysVar.Name

            ' As with local variables, a blank system value is an error only for non-nullable
            ' variables.
            If String.IsNullOrWhiteSpace(sysVar.Value) Then
                If Not cvar.IsNullable Then
                    Throw New ServiceException(2, "System variable is null: {0}", sysVar.Name)
                End If
                Exit Sub
            End If

            SetValue(ctx, cvar, sysVar.Value)
        End Sub

        Private Shared Sub SetValue(ByVal ctx As ICanvasContext, ByVal cvar As CanvasVariable, ByVal obj As Object)
            ' The converted value is stored on the variable and also set on the canvas context
            ' under the variable's name.
            Select Case cvar.Type
                Case VariableType.Boolean : cvar.Value = GetBoolean(cvar, obj)
                Case VariableType.DateTime : cvar.Value = GetDate(cvar, obj)
                Case VariableType.Number : cvar.Value = GetNumber(cvar, obj)
                Case VariableType.String : cvar.Value = GetString(cvar, obj)
                Case Else : Throw New ServiceException(2, "Variable '{0}' has an unknown type: {1}", cvar.Name, cvar.Type)
            End Select

            ctx.SetVariable(cvar.Name, cvar.Value)

            If Log.IsDebugEnabled Then Log.DebugFormat("{0} = [{1}]", cvar.Name, cvar.Value)

        End Sub

        Private Shared Function GetBoolean(ByVal cvar As CanvasVariable, ByVal obj As Object) As Boolean
            ' The checks run in order: a Boolean is returned as is, an Integer is true when
            ' non-zero, then a string is tried with Boolean.TryParse ("True" or "false") and then
            ' as an integer ("2" gives True, "0" gives False). Other types, such as Long, or text
            ' such as "yes", throw.
            If TypeOf obj Is Boolean Then Return CBool(obj)
            Dim s As String
            If TypeOf obj Is Integer Then
                Return (CInt(obj) <> 0)
            ElseIf TypeOf obj Is String Then
                s = CStr(obj)
                Dim b As Boolean
                If Boolean.TryParse(s, b) Then Return b
                Dim i As Integer
                If Integer.TryParse(s, i) Then Return (i <> 0)
            End If
            Throw New ServiceException(2, "Variable '{0}' expected boolean: {1}", cvar.Name, obj)
        End Function

        Private Shared Function GetDate(ByVal cvar As CanvasVariable, ByVal obj As Object) As DateTime
            ' Strings are parsed with DateTime.TryParse, which uses the current culture; a value
            ' of any other type throws.
            If TypeOf obj Is DateTime Then
                Return CDate(obj)
            ElseIf TypeOf obj Is String Then
                Dim d As DateTime
                If DateTime.TryParse(CStr(obj), d) Then Return d
            End If
            Throw New ServiceException(2, "Variable '{0}' expected date: {1}", cvar.Name, obj)
        End Function

        ''' <summary>
        ''' The return type is Object, so Decimal, Long and Integer values keep their own type. Only
        ''' strings are parsed, always into Decimal: "12.5" becomes 12.5D. Any other type, such as
        ''' Double, throws.
        ''' </summary>
        Private Shared Function GetNumber(ByVal cvar As CanvasVariable, ByVal obj As Object) As Object
            If TypeOf obj Is Decimal Then Return CDec(obj)
            If TypeOf obj Is Long Then Return CLng(obj)
            If TypeOf obj Is Integer Then Return CInt(obj)
            Dim n As Decimal
            If TypeOf obj Is String Then
                If Decimal.TryParse(CStr(obj), n) Then Return n
            End If
            Throw New ServiceException(2, "Variable '{0}' expected number: {1}", cvar.Name, obj)
        End Function

        Private Shared Function GetString(ByVal cvar As CanvasVariable, ByVal obj As Object) As String
            ' There is no type check here; the value goes straight through CStr, so for example a
            ' Boolean True becomes "True".
            Return CStr(obj)
        End Function

    End Class

End Namespace
