' Provides one shared rule engine for entity rules, built on first use with compiler options read
' from application settings. Construction registers this assembly, then each assembly the loader
' lists as carrying RulesAssemblyAttribute, so rules in those assemblies become available. Init
' only logs, but calling it through Instance forces that registration to happen up front.
Imports Sydatra.Core.Internals
Imports Sydatra.Logging
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Rules.Internals

Public NotInheritable Class EntityRuleEngine
    Inherits RuleEngine

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of EntityRuleEngine)()
    Private Shared _Instance As New EntityRuleEngine

    Public Shared ReadOnly Property Instance As EntityRuleEngine
        Get
            Return _Instance
        End Get
    End Property

    Private Sub New()
        MyBase.New(GetOptions())
        Me.Register(GetType(EntityRuleEngine).Assembly)
        For Each assembly In AssemblyLoader.List(Of RulesAssemblyAttribute)()
            Me.Register(assembly)
        Next
    End Sub

    Public Sub Init()
        If Log.IsDebugEnabled Then Log.Debug("Initialized.")
    End Sub

    Private Shared Function GetOptions() As CompilerOptions
        Return New CompilerOptions With {
            .IncludeRules = AddressOf IncludeRules,
            .IsAliasEnabled = IsAliasEnabled(),
            .IsIncludeEnabled = IsIncludeEnabled(),
            .IsRestrictedAllowed = IsRestrictedAllowed()}
    End Function

    ''' <summary>
    ''' Include directives resolve the node's name to a stored rule script; a missing script is a
    ''' rule error at that node.
    ''' </summary>
    Private Shared Function IncludeRules(node As TreeNode) As RuleSource
        Dim name = node.GetName()
        Dim script = RuleScript.Load(name)
        If script Is Nothing Then Throw New RuleException(node, "Rule Script not found: {0}", name)
        Return New RuleSource(script.Id, script.Name, script.GetStringContent())
    End Function

    ''' <summary>
    ''' Aliases are on unless the setting disables them; includes and restricted features stay off
    ''' unless enabled.
    ''' </summary>
    Private Shared Function IsAliasEnabled() As Boolean
        Return AppSettings.GetBoolean("Rules.Alias.Enabled", True)
    End Function

    Private Shared Function IsIncludeEnabled() As Boolean
        Return AppSettings.GetBoolean("Rules.Include.Enabled", False)
    End Function

    Private Shared Function IsRestrictedAllowed() As Boolean
        Return AppSettings.GetBoolean("Rules.Restricted.Allowed", False)
    End Function

End Class
