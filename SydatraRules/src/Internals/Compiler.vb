' Turns XML rule text into a RuleSet by walking elements recursively and matching each element
' name to a registered action or term factory. Compile parses the source into a root element named
' rules, and CompileAction then makes a TreeNode, compiles the element's child terms and child
' actions in two passes over the same children, and lets the factory create the result. Factories
' must be registered before Compile, because lookups read the Actions and Terms dictionaries. An
' include element resolves another source through the IncludeRules callback, gets a child context,
' and splices its actions in place. DepthStack and ScopeSelector support evaluation: nesting
' counters and the order in which scopes are searched.
Imports System.Collections.Generic
Imports System.Xml
Imports System.Xml.Linq
Imports Sydatra.Logging

Namespace Internals

Friend NotInheritable Class Compiler
  ''' <summary>
  ''' These reserved names are matched with ordinal, case-sensitive String.Equals in IsAlias and
  ''' IsInclude and in the root check, even though the Keywords set ignores case.
  ''' </summary>
  Private Const KEYWORD_ALIAS As String = "alias"
  Private Const KEYWORD_INCLUDE As String = "include"
  Private Const KEYWORD_RULES As String = "rules"
  Private ReadOnly IncludeRules As Func(Of TreeNode, RuleSource)
  Private ReadOnly IsAliasEnabled As Boolean
  Private ReadOnly IsIncludeEnabled As Boolean
  Private ReadOnly IsRestrictedAllowed As Boolean
  Private ReadOnly Terms As New Dictionary(Of String, TermFactory)()
  Private ReadOnly Actions As New Dictionary(Of String, ActionFactory)()
  ''' <summary>
  ''' Actions and terms share this one case-insensitive namespace, so a term cannot take an action's
  ''' name, or a reserved word's, unless its factory is an override.
  ''' </summary>
  Private ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
  Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of Compiler)()

  ''' <summary>
  ''' alias and include are reserved only when enabled; otherwise factories may register those names
  ''' as ordinary keywords.
  ''' </summary>
  Friend Sub New(options As CompilerOptions)
    IncludeRules = options.IncludeRules
    IsAliasEnabled = options.IsAliasEnabled
    IsIncludeEnabled = options.IsIncludeEnabled
    IsRestrictedAllowed = options.IsRestrictedAllowed
    If IsIncludeEnabled AndAlso IncludeRules Is Nothing Then
      Throw New ArgumentException("IncludeRules is required when IsIncludeEnabled is True.")
    End If
    Keywords.Add(KEYWORD_RULES)
    If IsAliasEnabled Then
      Keywords.Add(KEYWORD_ALIAS)
    End If
    If IsIncludeEnabled Then
      Keywords.Add(KEYWORD_INCLUDE)
    End If
  End Sub

  ''' <summary>
  ''' ParseRules runs outside the Try, so its RuleExceptions reach the caller unwrapped. Inside the
  ''' Try, RuleExceptions are rethrown as-is to keep their node details, and any other exception is
  ''' wrapped in a generic compile failure.
  ''' </summary>
  Friend Function Compile(source As RuleSource, Optional ctx As CompilerContext = Nothing) As RuleSet
    If ctx Is Nothing Then
      ctx = New CompilerContext(source)
    End If
    Dim result As RuleSet
    Dim root As XElement = ParseRules(ctx, source)
    Try
      result = DirectCast(CompileAction(ctx, root, RuleSet.Factory.Instance), RuleSet)
    Catch ex As RuleException
      Throw
    Catch ex As Exception
      Throw New RuleException(ex, My.Resources.ERR_FAILED_TO_COMPILE_RULES)
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Returns a copy, so callers cannot add or remove registrations; the factory objects themselves
  ''' are shared.
  ''' </summary>
  Friend Function GetActions() As Dictionary(Of String, ActionFactory)
    Return New Dictionary(Of String, ActionFactory)(Actions)
  End Function

  Friend Function GetTerms() As Dictionary(Of String, TermFactory)
    Return New Dictionary(Of String, TermFactory)(Terms)
  End Function

  ''' <summary>
  ''' When Keywords already holds the name, whether it came from a reserved word, an action or a
  ''' term, only an IsOverride factory may proceed, and it replaces any action stored under that
  ''' key. The Terms dictionary is left as it is. The override warning is written only when debug
  ''' logging is on and the old entry was an action.
  ''' </summary>
  Friend Sub Register(keyword As String, factory As ActionFactory)
    If Not Keywords.Add(keyword) Then
      If Not factory.IsOverride Then
        Throw New RuleException(My.Resources.ERR_KEYWORD_ALREADY_DEFINED, keyword, factory.DeclaringType.FullName)
      End If
      If Log.IsDebugEnabled Then
        Dim existing As ActionFactory = Nothing
        If Actions.TryGetValue(keyword, existing) Then
          Log.WarnFormat("Overrides: {0} -> {1}", keyword, existing.DeclaringType.FullName)
        End If
      End If
    End If
    Actions(keyword) = factory
  End Sub

  Friend Sub Register(keyword As String, factory As TermFactory)
    If Not Keywords.Add(keyword) Then
      If Not factory.IsOverride Then
        Throw New RuleException(My.Resources.ERR_KEYWORD_ALREADY_DEFINED, keyword, factory.DeclaringType.FullName)
      End If
      If Log.IsDebugEnabled Then
        Dim existing As TermFactory = Nothing
        If Terms.TryGetValue(keyword, existing) Then
          Log.WarnFormat("Overrides: {0} -> {1}", keyword, existing.DeclaringType.FullName)
        End If
      End If
    End If
    Terms(keyword) = factory
  End Sub

  ''' <summary>
  ''' BeforeCreate runs before any child is compiled, so whatever it does to the node is in place
  ''' for both passes. The term pass skips action children and the action pass skips term children,
  ''' so a child is compiled only once. Aliases are defined during the action pass, after this
  ''' element's terms are already compiled.
  ''' </summary>
  Private Function CompileAction(ctx As CompilerContext, child As XElement, factory As ActionFactory) As Action
    Dim node As New TreeNode(ctx, child, Nothing, Nothing)
    factory.BeforeCreate(node, child)
    node.SubTerms.AddRange(CompileTerms(ctx, child, factory))
    node.SubActions.AddRange(CompileActions(ctx, child, factory))
    Return factory.TryCreate(node)
  End Function

  ''' <summary>
  ''' Checks run in a fixed order: alias, include, the parent's local action, global action, then
  ''' term. Term children are skipped here because CompileTerms handles them. result.Count is the
  ''' index passed to IsValidIndex and counts spliced included actions; an include that yields 2
  ''' actions makes the next local action see index 2.
  ''' </summary>
  Private Function CompileActions(ctx As CompilerContext, parent As XElement, pfactory As ActionFactory) As ActionCollection
    Dim result As New ActionCollection()
    For Each child As XElement In parent.Elements()
      Dim localDef As LocalAction = Nothing
      Dim factory As ActionFactory = Nothing
      Dim keyword As String = child.Name.LocalName
      If IsAlias(keyword) Then
        DefineAlias(ctx, child)
      ElseIf IsInclude(keyword) Then
        result.AddRange(IncludeActions(ctx, child))
      ElseIf pfactory.IsLocalAction(keyword, localDef) Then
        ' Fail always throws, so the Add below is reached only for a valid position.
        If Not localDef.IsValidIndex(result.Count) Then
          Fail(ctx, child, My.Resources.ERR_KEYWORD_UNEXPECTED, keyword)
        End If
        result.Add(CompileAction(ctx, child, localDef.Factory))
      ElseIf TryGetAction(keyword, factory) Then
        ' OnlyLocalActions means the parent accepts only its own local actions, so a global action
        ' is rejected even though it is registered.
        If pfactory.OnlyLocalActions Then
          Fail(ctx, child, My.Resources.ERR_KEYWORD_UNEXPECTED, keyword)
        End If
        result.Add(CompileAction(ctx, child, factory))
      ElseIf Not IsTerm(keyword, pfactory) Then
        Fail(ctx, child, My.Resources.ERR_KEYWORD_UNRECOGNIZED, keyword)
      End If
    Next
    Return result
  End Function

  ''' <summary>
  ''' Under an action, local terms come first. Anything that counts as an action, including a
  ''' restricted one because IsAction ignores restriction, is left to CompileActions. Whatever is
  ''' left must be an allowed global term.
  ''' </summary>
  Private Function CompileTerms(ctx As CompilerContext, parent As XElement, pfactory As ActionFactory) As TermCollection
    Dim result As New TermCollection()
    For Each child As XElement In parent.Elements()
      Dim factory As TermFactory = Nothing
      Dim keyword As String = child.Name.LocalName
      Dim localDef As LocalTerm = Nothing
      If pfactory.IsLocalTerm(keyword, localDef) Then
        If Not localDef.IsValidIndex(result.Count) Then
          Fail(ctx, child, My.Resources.ERR_KEYWORD_UNEXPECTED, keyword)
        End If
        result.Add(CompileTerm(ctx, child, localDef.Factory))
      ElseIf Not IsAction(keyword, pfactory) Then
        If TryGetTerm(keyword, factory) Then
          If pfactory.OnlyLocalTerms Then
            Fail(ctx, child, My.Resources.ERR_KEYWORD_UNEXPECTED, keyword)
          End If
          result.Add(CompileTerm(ctx, child, factory))
        Else
          Fail(ctx, child, My.Resources.ERR_KEYWORD_UNRECOGNIZED, keyword)
        End If
      End If
    Next
    Return result
  End Function

  ''' <summary>
  ''' A term has only sub-terms, and its factory gets no BeforeCreate step.
  ''' </summary>
  Private Function CompileTerm(ctx As CompilerContext, child As XElement, factory As TermFactory) As Term
    Dim node As New TreeNode(ctx, child, Nothing, Nothing)
    node.SubTerms.AddRange(CompileTerms(ctx, child, factory))
    Return factory.TryCreate(node)
  End Function

  ''' <summary>
  ''' Under a term, a child whose name is an action, alias or include is an error that names the
  ''' parent element, because terms cannot contain actions.
  ''' </summary>
  Private Function CompileTerms(ctx As CompilerContext, parent As XElement, pfactory As TermFactory) As TermCollection
    Dim result As New TermCollection()
    For Each child As XElement In parent.Elements()
      Dim factory As TermFactory = Nothing
      Dim keyword As String = child.Name.LocalName
      Dim localDef As LocalTerm = Nothing
      If pfactory.IsLocalTerm(keyword, localDef) Then
        If Not localDef.IsValidIndex(result.Count) Then
          Fail(ctx, child, My.Resources.ERR_KEYWORD_UNEXPECTED, keyword)
        End If
        result.Add(CompileTerm(ctx, child, localDef.Factory))
      ElseIf TryGetTerm(keyword, factory) Then
        If pfactory.OnlyLocalTerms Then
          Fail(ctx, child, My.Resources.ERR_KEYWORD_UNEXPECTED, keyword)
        End If
        result.Add(CompileTerm(ctx, child, factory))
      ElseIf IsAction(keyword) Then
        Fail(ctx, child, My.Resources.ERR_SUB_ACTIONS_NOT_ALLOWED, parent.Name.LocalName)
      Else
        Fail(ctx, child, My.Resources.ERR_KEYWORD_UNRECOGNIZED, keyword)
      End If
    Next
    Return result
  End Function

  ''' <summary>
  ''' A missing attribute makes child.@name return Nothing, which also fails the blank check; Fail
  ''' throws, so ctx.DefineAlias is reached only with both values present.
  ''' </summary>
  Private Sub DefineAlias(ctx As CompilerContext, child As XElement)
    Dim aliasName As String = child.@name
    If String.IsNullOrWhiteSpace(aliasName) Then
      Fail(ctx, child, My.Resources.ERR_ALIAS_NAME_REQUIRED)
    End If
    Dim aliasValue As String = child.@value
    If String.IsNullOrWhiteSpace(aliasValue) Then
      Fail(ctx, child, My.Resources.ERR_ALIAS_VALUE_REQUIRED)
    End If
    ctx.DefineAlias(New TreeNode(ctx, child, Nothing, Nothing), aliasName, aliasValue)
  End Sub

  ''' <summary>
  ''' The included source is compiled in a new context from AddReference. Before that, a source
  ''' whose name IsRecursive reports for this context is rejected. Errors from the included rules
  ''' are rolled up with the include node and source name so they point at the include site.
  ''' ParseRules sits outside the Try, so XML errors are not rolled up.
  ''' </summary>
  Private Function IncludeActions(parent As CompilerContext, include As XElement) As ActionCollection
    Dim result As ActionCollection
    Dim node As New TreeNode(parent, include, Nothing, Nothing)
    Dim source As RuleSource = TryIncludeRules(node)
    If parent.IsRecursive(source.Name) Then
      Throw New RuleException(node, My.Resources.ERR_INCLUDE_RECURSIVE)
    End If
    Dim ctx As CompilerContext = parent.AddReference(source)
    Dim root As XElement = ParseRules(ctx, source)
    Try
      ' Only the action pass runs on the included root, so term children there are skipped without
      ' being compiled or rejected.
      result = CompileActions(ctx, root, RuleSet.Factory.Instance)
    Catch ex As RuleException
      Throw RuleException.Rollup(ex, node, source.Name)
    Catch ex As Exception
      Throw New RuleException(node, ex, My.Resources.ERR_INCLUDE_FAILED_TO_COMPILE, ex.Message)
    End Try
    Return result
  End Function

  ''' <summary>
  ''' IncludeRules is set whenever this is reached: IsInclude is True only when includes are
  ''' enabled, and the constructor then requires the callback.
  ''' </summary>
  Private Function TryIncludeRules(node As TreeNode) As RuleSource
    Try
      Return IncludeRules.Invoke(node)
    Catch ex As RuleException
      Throw
    Catch ex As Exception
      Throw New RuleException(node, ex, My.Resources.ERR_INCLUDE_FAILED, ex.Message)
    End Try
  End Function

  Private Function IsAlias(keyword As String) As Boolean
    Return IsAliasEnabled AndAlso String.Equals(keyword, KEYWORD_ALIAS)
  End Function

  Private Function IsInclude(keyword As String) As Boolean
    Return IsIncludeEnabled AndAlso String.Equals(keyword, KEYWORD_INCLUDE)
  End Function

  Private Function IsAction(keyword As String) As Boolean
    Return IsAlias(keyword) OrElse IsInclude(keyword) OrElse Actions.ContainsKey(keyword)
  End Function

  ''' <summary>
  ''' A name counts as an action if it is alias, include or a global action, or if the given factory
  ''' declares it as a local action.
  ''' </summary>
  Private Function IsAction(keyword As String, factory As ActionFactory) As Boolean
    If Not IsAction(keyword) Then
      Dim localDef As LocalAction = Nothing
      Return factory.IsLocalAction(keyword, localDef)
    End If
    Return True
  End Function

  Private Function IsTerm(keyword As String) As Boolean
    Return Terms.ContainsKey(keyword)
  End Function

  Private Function IsTerm(keyword As String, factory As ActionFactory) As Boolean
    If Not IsTerm(keyword) Then
      Dim localDef As LocalTerm = Nothing
      Return factory.IsLocalTerm(keyword, localDef)
    End If
    Return True
  End Function

  ''' <summary>
  ''' A restricted factory is usable only when IsRestrictedAllowed is set. Otherwise a warning is
  ''' logged and the name is treated as unknown, though the ByRef factory may already hold the found
  ''' entry.
  ''' </summary>
  Private Function TryGetAction(keyword As String, ByRef factory As ActionFactory) As Boolean
    Dim result As Boolean
    If Not Actions.TryGetValue(keyword, factory) Then
      result = False
    ElseIf factory.IsRestricted AndAlso Not IsRestrictedAllowed Then
      Log.WarnFormat("Attempted to use restricted action: {0}", keyword)
      result = False
    Else
      result = True
    End If
    Return result
  End Function

  Private Function TryGetTerm(keyword As String, ByRef factory As TermFactory) As Boolean
    Dim result As Boolean
    If Not Terms.TryGetValue(keyword, factory) Then
      result = False
    ElseIf factory.IsRestricted AndAlso Not IsRestrictedAllowed Then
      Log.WarnFormat("Attempted to use restricted term: {0}", keyword)
      result = False
    Else
      result = True
    End If
    Return result
  End Function

  ''' <summary>
  ''' Blank content yields an empty rules element rather than an error. Otherwise the root's local
  ''' name must be exactly rules, and any XML namespace is ignored.
  ''' </summary>
  Private Shared Function ParseRules(ctx As CompilerContext, source As RuleSource) As XElement
    Dim result As XElement
    If String.IsNullOrWhiteSpace(source.Content) Then
      result = New XElement(KEYWORD_RULES)
    Else
      Dim root As XElement = ParseXML(source)
      If root.Name.LocalName <> KEYWORD_RULES Then
        Fail(ctx, root, My.Resources.ERR_UNRECOGNIZED_ROOT)
      End If
      result = root
    End If
    Return result
  End Function

  Private Shared Function ParseXML(source As RuleSource) As XElement
    Try
      ' SetLineInfo keeps line positions on the elements for TreeNode-based error reports.
      Return XElement.Parse(source.Content, LoadOptions.SetLineInfo)
    Catch ex As XmlException
      ' XML syntax errors are reported with the source's ID, its name and the parser's line
      ' number.
      Throw New RuleException(ex, source.ID, source.Name, ex.LineNumber, ex.Message)
    Catch ex As Exception
      Throw New RuleException(ex, My.Resources.ERR_FAILED_TO_PARSE_RULES)
    End Try
  End Function

  ''' <summary>
  ''' Always throws; callers rely on this to stop processing, although the code after each call
  ''' still compiles.
  ''' </summary>
  Private Shared Sub Fail(ctx As CompilerContext, e As XElement, msg As String, ParamArray args() As Object)
    Throw New RuleException(New TreeNode(ctx, e, Nothing, Nothing), msg, args)
  End Sub

End Class

''' <summary>
''' All options default to False or Nothing. IncludeRules must be set when IsIncludeEnabled is True,
''' or the Compiler constructor throws.
''' </summary>
Public NotInheritable Class CompilerOptions
  Property IsAliasEnabled As Boolean
  Property IsIncludeEnabled As Boolean
  Property IsRestrictedAllowed As Boolean
  Property IncludeRules As Func(Of TreeNode, RuleSource)

End Class

''' <summary>
''' Keeps a nesting counter plus a stack of saved counter values. Execute raises the counter around
''' an operation. Invoke runs an operation from zero and then restores the previous count. For
''' example, at depth 2, Invoke pushes 2, sets 0, runs the operation (where Execute may raise it to
''' 1), then pops back to 2.
''' </summary>
Friend NotInheritable Class DepthStack
  Private Depth As Integer
  Private ReadOnly Stack As System.Collections.Generic.Stack(Of Integer)

  Public Sub New()
    Depth = 0
    Stack = New System.Collections.Generic.Stack(Of Integer)()
  End Sub

  Friend Property Current As Integer
    Get
      Return Depth
    End Get
    Private Set(value As Integer)
      Depth = value
    End Set
  End Property

  ''' <summary>
  ''' Decrement runs in Finally, so the count is restored even when the operation throws.
  ''' </summary>
  Friend Function Execute(Of T)(op As Func(Of T)) As T
    Try
      Increment()
      Return op.Invoke()
    Finally
      Decrement()
    End Try
  End Function

  Friend Function Invoke(Of T)(op As Func(Of T)) As T
    Dim result As T
    If Current = 0 Then
      result = op.Invoke()
    Else
      Try
        Push()
        result = op.Invoke()
      Finally
        Pop()
      End Try
    End If
    Return result
  End Function

  Friend Sub Invoke(op As System.Action)
    If Current = 0 Then
      op.Invoke()
      Return
    End If
    Try
      Push()
      op.Invoke()
    Finally
      Pop()
    End Try
  End Sub

  Private Sub Increment()
    Current = Current + 1
  End Sub

  Private Sub Decrement()
    ' The counter never drops below zero.
    If Current > 0 Then
      Current = Current - 1
    End If
  End Sub

  Private Sub Pop()
    ' With nothing saved, Pop leaves the counter unchanged.
    If Stack.Count > 0 Then
      Current = Stack.Pop()
    End If
  End Sub

  Private Sub Push()
    Stack.Push(Current)
    Current = 0
  End Sub

End Class

''' <summary>
''' The dictionary is created lazily, without thread safety, on the first SetObject. Reads before
''' that return the default value and do not create it.
''' </summary>
Public NotInheritable Class ScopedObjectMap
  Inherits Lazy(Of Dictionary(Of String, Object))

  Friend Sub New()
    MyBase.New(False)
  End Sub

  Public Function GetObject(Of T)() As T
    ' The key is the FullName of the static type T, while SetObject(obj) keys by the runtime type.
    ' An object stored as a derived type is therefore not found by GetObject(Of BaseType)().
    Return GetObject(Of T)(GetType(T).FullName)
  End Function

  Public Function GetObject(Of T)(key As String) As T
    Dim result As T
    If Not IsValueCreated Then
      result = Nothing
    Else
      Dim obj As Object = Nothing
      If Not Value.TryGetValue(key, obj) Then
        result = Nothing
      Else
        ' DirectCast throws InvalidCastException when the stored object is not a T.
        result = DirectCast(obj, T)
      End If
    End If
    Return result
  End Function

  Public Sub SetObject(obj As Object)
    SetObject(obj.GetType().FullName, obj)
  End Sub

  Public Sub SetObject(key As String, obj As Object)
    Value(key) = obj
  End Sub

  Friend Iterator Function GetKeys() As IEnumerable(Of String)
    If IsValueCreated AndAlso Value.Count > 0 Then
      For Each key As String In Value.Keys
        Yield key
      Next
    End If
  End Function

End Class

''' <summary>
''' IsClosed stops the search outward in ScopeSelector.GetScopes after this scope.
''' </summary>
Public NotInheritable Class Scope
  Friend ReadOnly IsClosed As Boolean
  Friend ReadOnly IsNested As Boolean
  Friend ReadOnly Functions As FunctionMap
  Friend ReadOnly Procedures As ProcedureMap
  Friend ReadOnly Lists As ListTermMap
  Friend ReadOnly Variables As VariableMap
  Friend ReadOnly Maps As MapMap
  Friend ReadOnly JTokens As JTokenMap
  Friend ReadOnly XElements As XElementMap
  Public ReadOnly Objects As ScopedObjectMap

  Friend Sub New(ctx As Context, closed As Boolean, nested As Boolean)
    IsClosed = closed
    IsNested = nested
    Functions = New FunctionMap()
    Procedures = New ProcedureMap()
    Lists = New ListTermMap(ctx)
    Variables = New VariableMap(ctx)
    Maps = New MapMap()
    JTokens = New JTokenMap()
    XElements = New XElementMap()
    Objects = New ScopedObjectMap()
  End Sub

End Class

Public MustInherit Class ScopeSelector
  Protected ReadOnly Context As Context

  Private ReadOnly Property ArgDepth As Integer
    Get
      Return Me.Context.ArgDepth.Current
    End Get
  End Property

  Private ReadOnly Property GlobalScope As Scope
    Get
      Return Me.ScopeStack.GlobalScope
    End Get
  End Property

  Private ReadOnly Property ScopeStack As ScopeStack
    Get
      Return Me.Context.ScopeStack
    End Get
  End Property

  Protected Sub New(ctx As Context)
    Me.Context = ctx
  End Sub

  Protected Function GetScope(node As TreeNode) As Scope
    Return Me.ScopeStack.GetScope(node)
  End Function

  ''' <summary>
  ''' A global node sees only the global scope. When ArgDepth is above zero, the first ArgDepth
  ''' stack entries are skipped at first and the rest come before global. Local nodes then also get
  ''' those skipped entries, up to a closed one. For example, with ArgDepth 1 and stack order A, B,
  ''' C, a local node gets B, C, global, A. Otherwise entries are yielded up to and including the
  ''' first closed one, then global.
  ''' </summary>
  Protected Iterator Function GetScopes(node As TreeNode) As IEnumerable(Of Scope)
    If node.IsGlobal() Then
      Yield GlobalScope
    ElseIf ArgDepth > 0 Then
      For Each item As Scope In ScopeStack.Skip(ArgDepth)
        Yield item
      Next
      Yield GlobalScope
      If node.IsLocal() Then
        For Each item As Scope In ScopeStack.Take(ArgDepth)
          Yield item
          If item.IsClosed Then
            Exit For
          End If
        Next
      End If
    Else
      For Each item As Scope In ScopeStack
        Yield item
        If item.IsClosed Then
          Exit For
        End If
      Next
      Yield GlobalScope
    End If
  End Function

End Class

End Namespace
