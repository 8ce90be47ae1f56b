' Keeps compiled rule sets in one shared cache, keyed by script ID or by script name, and drops an
' entry after an hour without reads. On a miss, a lookup loads the script, compiles its text
' through the entity rule engine and stores the result. A lookup by name also stores the result
' under the ID, but a lookup by ID stores nothing under the name. A missing script throws, and an
' empty one gives Nothing, which is not stored, so every later lookup loads it again.
Imports Sydatra.Core.Internals
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Entities

Public NotInheritable Class RuleSetCache
  Inherits CacheManager

  Private Shared ReadOnly Log As Sydatra.Logging.ILog = Sydatra.Logging.LogManager.GetLogger(Of RuleSetCache)()

  Private Sub New()
    ' One hour of sliding expiration is passed to the base class.
    MyBase.New(New TimeSpan(1, 0, 0))
  End Sub

  Public Shared ReadOnly Property Instance As New RuleSetCache()

  Public Overloads Sub Clear()
    ' GetObjects returns a copied list, so entries can be removed while the loop runs.
    SyncLock CacheLock
      ' With no parts, the key is just the RuleSet type prefix, which every key from this class's
      ' GetKey begins with.
      Dim key As String = Me.GetKey()
      For Each kvp In Me.GetObjects(key)
        Me.RemoveObject(kvp.Key)
      Next
    End SyncLock
  End Sub

  Public Overloads Shared Function GetRuleSet(scriptID As Guid?, scriptName As String) As RuleSet
    ' The ID takes precedence over the name. With no ID and a name that is blank or only spaces,
    ' the result is Nothing.
    If scriptID IsNot Nothing Then
      Return Instance.GetRuleSet(scriptID.Value)
    ElseIf Not String.IsNullOrWhiteSpace(scriptName) Then
      Return Instance.GetRuleSet(scriptName)
    End If

    Return Nothing
  End Function

  Public Overloads Function GetRuleSet(scriptID As Guid) As RuleSet
    Return Me.GetObject(Of RuleSet)(Me.GetKey(scriptID),
                                 Function()
                                   Dim script As RuleScript = Me.LoadScript(scriptID)
                                   Dim rules As RuleSet = Me.CompileRules(script)
                                   If rules IsNot Nothing Then
                                     Me.SetObject(GetKey(script.Id), rules)
                                   End If

                                   Return rules
                                 End Function
                                )
  End Function

  Public Overloads Function GetRuleSet(scriptName As String) As RuleSet
    ' No parent context is passed, so the compile runs with a Nothing context.
    Return Me.GetRuleSet(scriptName, Nothing)
  End Function

  Public Overloads Sub Remove(scriptID As Guid)
    ' Only the ID key is dropped, so an entry stored under the name stays until it expires.
    Me.RemoveObject(Me.GetKey(scriptID))
  End Sub

  Public Overloads Sub Update(script As RuleScript, rules As RuleSet)
    SyncLock CacheLock
      ' A Nothing rule set removes both keys; otherwise both keys point to the same rule set.
      If rules Is Nothing Then
        Me.RemoveObject(Me.GetKey(script.Id))
        Me.RemoveObject(Me.GetKey(script.Name))
      Else
        Me.SetObject(Me.GetKey(script.Id), rules)
        Me.SetObject(Me.GetKey(script.Name), rules)
      End If
    End SyncLock
  End Sub

  Friend Overloads Function GetRuleSet(scriptName As String, parent As CompilerContext) As RuleSet
    Return Me.GetObject(Of RuleSet)(Me.GetKey(scriptName),
                                 Function()
                                   Dim script As RuleScript = Me.LoadScript(scriptName)
                                   Dim rules As RuleSet = Me.CompileRules(script, parent)
                                   If rules IsNot Nothing Then
                                     ' The result is also stored under the ID, so a later lookup
                                     ' by ID finds it without compiling again.
                                     Me.SetObject(GetKey(script.Id), rules)
                                   End If

                                   Return rules
                                 End Function
                                 )

  End Function

  Private Overloads Function CompileRules(script As RuleScript, Optional parent As CompilerContext = Nothing) As RuleSet
    If script Is Nothing Then Return Nothing

    Dim code As String = script.GetStringContent()
    ' Whitespace-only content gives Nothing, so SetObject removes the key rather than caching it.
    If String.IsNullOrWhiteSpace(code) Then
      If Log.IsDebugEnabled Then Log.DebugFormat("Rule Script '{0}' has no content.", script.Name)
      Return Nothing
    End If

    Dim ruleSrc As RuleSource = New RuleSource(script.Id, script.Name, code)
    ' Only when a parent is given does the engine get the context that parent.AddReference
    ' returns.
    Dim ctx As CompilerContext = If(parent IsNot Nothing, parent.AddReference(ruleSrc), Nothing)
    Return EntityRuleEngine.Instance.Compile(ruleSrc, ctx)
  End Function

  Private Overloads Function GetKey(ParamArray args() As Object) As String
    ' Keys are built from the RuleSet type name rather than this class's name. An ID and a name
    ' give keys such as "<RuleSet name>|<guid>|" and "<RuleSet name>|<name>|".
    Return MyBase.GetKey(Of RuleSet)(args)
  End Function

  Private Function LoadScript(scriptID As Guid) As RuleScript
    Dim result As RuleScript = RuleScript.Load(scriptID)
    If result Is Nothing Then
      ' The throw leaves the factory before SetObject runs, so a missing script is never cached.
      Throw New RuleException("Rule Script not found.").AddTag("ID", scriptID)
    End If
    Return result
  End Function

  Private Function LoadScript(scriptName As String) As RuleScript
    Dim result As RuleScript = RuleScript.Load(scriptName)
    If result Is Nothing Then
      Throw New RuleException("Rule Script not found: {0}", scriptName)
    End If
    Return result
  End Function

End Class
