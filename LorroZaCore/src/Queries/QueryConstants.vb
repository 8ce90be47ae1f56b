' Holds a Friend data-contract namespace string, visible only inside this assembly.
Namespace Queries

	Module QueryConstants
		Friend Const QueriesNamespace As String = "http://schemas.datacontract.org/2004/07/LorroZa.Core.Queries"
	End Module

End Namespace
