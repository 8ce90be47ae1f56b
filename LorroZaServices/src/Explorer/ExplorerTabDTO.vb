' Describes one tab of an explorer view: its entity and folder, the folder's icon, name and
' description, a file count, and flags for whether the tab is hidden or selected.
Imports System.Runtime.Serialization

Namespace Explorer
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ExplorerTabDTO
		<DataMember()> Public Property EntityID As Int32
		<DataMember()> Public Property FolderID As Int32
		<DataMember()> Public Property FolderIcon As String
		<DataMember()> Public Property FolderName As String
		<DataMember()> Public Property FolderDescription As String
		<DataMember()> Public Property FileCount As Int64
		<DataMember()> Public Property IsHidden As Boolean
		<DataMember()> Public Property Selected As Boolean

	End Class
End Namespace
