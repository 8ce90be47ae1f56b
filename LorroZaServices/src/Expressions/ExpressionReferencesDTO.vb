' Groups the references to one expression into those coming from decisions and those coming from
' folders. Both collection types are defined in other namespaces.
Imports System.Runtime.Serialization
Imports LorroZa.Services.Processes
Imports LorroZa.Services.Explorer.Model

Namespace Expressions
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ExpressionReferencesDTO
		<DataMember()> Public Property FromDecisions As DecisionReferenceCollection
		<DataMember()> Public Property FromFolders As FolderReferenceCollection
	End Class
End Namespace
