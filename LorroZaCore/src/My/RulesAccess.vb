' The rules part (LorroZaCoreRules) builds the SQL of its for-each queries from the extensions' own table and
' column names, which this part keeps to its friends (ExtensionColumn.GetColumnName, Cache.Table).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("LorroZaCoreRules")>
