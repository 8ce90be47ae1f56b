' Runs the rule set attached to a canvas script against an entity context, and copies the
' resulting variables back into the canvas state. Execute resets the state's context, loads the
' rule set through a cache, and runs it. It then checks that each declared canvas variable set by
' the rules holds a value of the expected type. Rule and build failures are rethrown as
' ServiceException, keeping the tags of a rule exception.
Imports Sydatra.Core
Imports Sydatra.Rules
Imports Core = LorroZa.Core
Imports LorroZa.Services.Canvas
Imports LorroZa.Server.Services

Namespace Services.Canvas
  ''' <summary>
  ''' Executes canvas rules.
  ''' </summary>
  Friend NotInheritable Class CanvasRules
    Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(GetType(CanvasRules))

    Private Sub New()
    End Sub

    Friend Shared Sub Execute(ByVal state As Core.Canvas.CanvasState, ByVal entID As Integer?, Optional ByVal rowID As Integer = 0, Optional ByVal parent As Core.EntityBase = Nothing)
      Dim [set] As RuleSet
      ' The context is replaced before the script check, so a canvas without a script still ends
      ' with an empty context.
      state.Content.Context = New Core.Canvas.ContextVariables()

      If state.Content.Script.ScriptID.HasValue = False Then Return
      [set] = GetRuleSet(state.Content.Script.ScriptID.Value)
      If [set] IsNot Nothing Then

        If Log.IsDebugEnabled Then Log.DebugFormat("Executing '{0}' rules ...", [set].Name)

        ' A missing entity ID is passed as 0.
        Dim cont As New Core.Rules.EntityContext(entID.GetValueOrDefault(), rowID, parent)
        If state.Document.Type = CanvasType.List Then cont.Value("RuleEvent.Context.ListExtensionID") = state.Document.ExtensionID

        Try
          [set].Execute(cont)
        Catch ex As RuleException
          Throw New ServiceException(ex, ServicesError.RuleEvaluationError, ex.Message).AddTags(ex.Tags)
        Catch ex As Exception
          Throw New ServiceException(ex, ServicesError.RuleEvaluationError, ex.Message)
        End Try

        If Log.IsDebugEnabled Then Log.DebugFormat("'{0}' rules executed.", [set].Name)

        For Each pair As KeyValuePair(Of String, Object) In cont
          ' Keys with the RuleEvent.Context. prefix, such as the list extension ID set above, are
          ' inputs for the rules and are not copied into the canvas context.
          If pair.Key.StartsWith("RuleEvent.Context.") Then Continue For
          state.Content.Context(pair.Key) = pair.Value
        Next
        ValidateVariableTypes(state.Content)
      End If
    End Sub

#Region "Shared"
    Private Shared Function GetRuleSet(ByVal scriptID As Guid) As RuleSet
      Try
        Return Core.Rules.RuleSetCache.Instance.GetRuleSet(scriptID)
      Catch ex As RuleException
        Throw New ServiceException(ex, ServicesError.BuildRulesFailed, ex.Message).AddTags(ex.Tags)
      Catch ex As Exception
        Log.Warn("GetRuleSet Failed!", ex)
        Throw New ServiceException(ex, ServicesError.BuildRulesFailed, ex.Message)
      End Try
    End Function
#End Region
#Region "Utils"
    Private Shared Sub ValidateVariableTypes(ByVal doc As Core.Canvas.DocumentContent)
      Dim var As Core.Canvas.CanvasVariable

      For Each pair As KeyValuePair(Of String, Object) In doc.Context
        var = Nothing
        ' Only keys declared as canvas variables are checked, and other values pass unchecked. A
        ' null value is accepted only for a nullable variable.
        If doc.Variables.TryGetValue(pair.Key, var) Then
          If pair.Value IsNot Nothing Then
            ValidateVariableType(var, pair.Value.GetType())
          ElseIf var.IsNullable = False Then
            Throw New ServiceException(2, "Variable '{0}' must not be null.", var.Name)
          End If
        End If
      Next
    End Sub

    Private Shared Sub ValidateVariableType(ByVal var As Core.Canvas.CanvasVariable, ByVal objType As Type)
      ' Types must match exactly. A Number variable accepts Decimal, Integer or Long, so a Double
      ' value falls through to the exception below, as does any unmatched variable type.
      Select Case var.Type
        Case CanvasVariableType.Bool
          If objType.Equals(GetType(Boolean)) Then Return
        Case CanvasVariableType.DateTime
          If objType.Equals(GetType(Date)) Then Return
        Case CanvasVariableType.Number
          If objType.Equals(GetType(Decimal)) OrElse objType.Equals(GetType(Integer)) Then Return
          If objType.Equals(GetType(Long)) Then Return
        Case CanvasVariableType.String
          If objType.Equals(GetType(String)) Then Return
      End Select
      Throw New ServiceException(2, "Variable '{0}' is {1}, but expected {2}.", var.Name, objType.Name, var.Type)
    End Sub
#End Region
  End Class
End Namespace
