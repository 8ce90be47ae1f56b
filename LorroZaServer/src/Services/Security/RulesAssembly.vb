Imports Sydatra.Rules.Internals

' The rules engine (EntityRuleEngine) registers the actions of the assemblies so marked: here the
' sync-groups and sync-users actions (SyncGroups, SyncUsers).
<Assembly: RulesAssembly()>
