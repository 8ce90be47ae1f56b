' Services
Imports System.Runtime.Serialization

Namespace Framework

	''' <summary>
	''' Single payload returned by FrameworkServiceClient.GetFrameworkData, bundling the user,
	''' entity types, views and recent items into one call.
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class FrameworkDTO

		<DataMember()>
		Public Property ApplicationID As String

		<DataMember()>
		Public Property ApplicationName As String

		<DataMember()>
		Public Property CurrentUser As CurrentUserDTO

		''' <summary>
		''' Elements serialize as Type, per EntityTypeCollection's contract.
		''' </summary>
		<DataMember()>
		Public Property EntityTypes As EntityTypeCollection

		<DataMember()>
		Public Property IsLocalAuth As Boolean

		<DataMember()>
		Public Property IsNewAdminsOnly As Boolean

		''' <summary>
		''' RecentEntities and RecentViews share ItemCollection, so both carry only ID, Name and
		''' Description.
		''' </summary>
		<DataMember()>
		Public Property RecentEntities As ItemCollection

		<DataMember()>
		Public Property RecentViews As ItemCollection

		<DataMember()>
		Public Property SupportURL As String

		<DataMember()>
		Public Property Views As ViewCollection


	End Class

End Namespace
