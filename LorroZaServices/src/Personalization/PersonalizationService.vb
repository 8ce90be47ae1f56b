' Declares the personalization wire types and two clients. WorkingSetServiceClient forwards
' quick-access and recent-item operations, which exchange WorkingSetItemDTO values identified by
' Route. PersonalizationServiceClient forwards loading and saving of PreferencesDTO with its
' nested XmlFormatSettingsDTO. Each client method passes its arguments unchanged to the matching
' operation through the inherited Invoke and returns that response. The collection types subclass
' List so that they serialize as repeated named elements.
Imports System
Imports System.Runtime.Serialization
Imports Sydatra
Imports Sydatra.Services
Imports Sydatra.Services.Collections

Namespace Personalization


	'********************************************************************************************************************
	'********************************************************************************************************************
	'********************************************************************************************************************
	#Region " WorkingSet "

	Public NotInheritable Class WorkingSetServiceClient
		Inherits ServiceClient(Of IWorkingSetService)
		Implements IWorkingSetService

		''' <summary>
		''' Quick access and recent items share WorkingSetItemDTO. Additions send a whole item while
		''' deletions send only routes, so Route is what identifies an item.
		''' </summary>
		Public Function AddQuickAccess(src As WorkingSetItemDTO) As Sydatra.Services.ServiceResponse Implements IWorkingSetService.AddQuickAccess
			Return Me.Invoke(Function(service) service.AddQuickAccess(src))
		End Function

		''' <summary>
		''' Takes a collection of routes so that several quick-access entries go in one call,
		''' whereas DeleteRecentItem takes a single route.
		''' </summary>
		Public Function DeleteQuickAccess(routes As StringCollection) As Sydatra.Services.ServiceResponse Implements IWorkingSetService.DeleteQuickAccess
			Return Me.Invoke(Function(service) service.DeleteQuickAccess(routes))
		End Function

		Public Function LoadQuickAccess() As Sydatra.Services.ServiceResponse(Of WorkingSetItemCollection) Implements IWorkingSetService.LoadQuickAccess
			Return Me.Invoke(Function(service) service.LoadQuickAccess())
		End Function

		Public Function AddRecentItem(src As WorkingSetItemDTO) As Sydatra.Services.ServiceResponse Implements IWorkingSetService.AddRecentItem
			Return Me.Invoke(Function(service) service.AddRecentItem(src))
		End Function

		Public Function LoadRecentItems() As Sydatra.Services.ServiceResponse(Of WorkingSetItemCollection) Implements IWorkingSetService.LoadRecentItems
			Return Me.Invoke(Function(service) service.LoadRecentItems())
		End Function

		Public Function DeleteRecentItem(route As String) As Sydatra.Services.ServiceResponse Implements IWorkingSetService.DeleteRecentItem
			Return Me.Invoke(Function(service) service.DeleteRecentItem(route))
		End Function

	End Class


	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class WorkingSetItemDTO

		<DataMember> Public Property Name As String
		<DataMember> Public Property Route As String

	End Class

	<CollectionDataContract(ItemName:="Item", Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class WorkingSetItemCollection
		Inherits List(Of WorkingSetItemDTO)

		''' <summary>
		''' The empty body still calls List's parameterless constructor implicitly, and the
		''' serializer needs this constructor to create the list before adding Item elements.
		''' </summary>
		Public Sub New()
		End Sub
		''' <summary>
		''' Copies the given items, and a null sequence raises ArgumentNullException.
		''' </summary>
		Public Sub New(items As IEnumerable(Of WorkingSetItemDTO))
			MyBase.New(items)
		End Sub

	End Class

	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class WorkingSetDTO

		''' <summary>
		''' The ID is nullable, so a working set can travel with no identifier, and Nothing is
		''' written as a nil element.
		''' </summary>
		<DataMember> Public Property ID As Guid?
		<DataMember> Public Property Name As String
		''' <summary>
		''' The initializer gives objects built in code an empty list, but DataContractSerializer
		''' skips initializers. A payload without Items therefore deserializes with Items as
		''' Nothing, so check for Nothing before iterating.
		''' </summary>
		<DataMember> Public Property Items As WorkingSetItemCollection = New WorkingSetItemCollection()

	End Class

	<CollectionDataContract(ItemName:="WorkingSet", Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class WorkingSetCollection
		Inherits List(Of WorkingSetDTO)

		Public Sub New()
		End Sub
		Public Sub New(items As IEnumerable(Of WorkingSetDTO))
			MyBase.New(items)
		End Sub

	End Class


	#End Region


	'********************************************************************************************************************
	'********************************************************************************************************************
	'********************************************************************************************************************
	#Region " Personalization "


	'********************************************************************************************************************
	'********************************************************************************************************************
	'********************************************************************************************************************
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class PreferencesDTO

		<DataMember> Public Property UserID As Integer
		<DataMember> Public Property IsAdmin As Boolean
		''' <summary>
		''' These enum-typed members serialize by member name. A value outside the declared members
		''' fails serialization, so both sides must share the same enum definitions.
		''' </summary>
		<DataMember> Public Property ExplorerAncestorDisplayMode As AncestorDisplayMode
		<DataMember> Public Property OpenLastViewedExplorerFolder As Boolean
		<DataMember> Public Property OnCreateBehavior As OnCreateBehavior
		<DataMember> Public Property OnOpenBehavior As OnOpenBehavior
		<DataMember> Public Property ScrollBarSize As Integer
		''' <summary>
		''' The nested settings object has no initializer, so it is Nothing unless set, and readers
		''' must handle Nothing.
		''' </summary>
		<DataMember> Public Property XmlFormatSettings As XmlFormatSettingsDTO

	End Class

	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class XmlFormatSettingsDTO

		<DataMember> Public Property IndentChars As IndentChars
		<DataMember> Public Property IndentSpaces As Integer
		<DataMember> Public Property NewLineOnAttributes As Boolean

	End Class

	'****************************************************************************************
	'****************************************************************************************
	'****************************************************************************************
	Public NotInheritable Class PersonalizationServiceClient
		Inherits ServiceClient(Of IPersonalizationService)
		Implements IPersonalizationService

		''' <summary>
		''' Unlike SavePreferences, this method chooses the user by an explicit argument. The
		''' returned PreferencesDTO carries UserID and IsAdmin alongside the settings.
		''' </summary>
		Public Function LoadPreferences(userID As Integer) As Sydatra.Services.ServiceResponse(Of PreferencesDTO) _
		Implements IPersonalizationService.LoadPreferences
			Return Me.Invoke(Function(service) service.LoadPreferences(userID))
		End Function

		''' <summary>
		''' The preferences saved are the current user's, whatever prefs.UserID names; no user
		''' argument is passed.
		''' </summary>
		Public Function SavePreferences(prefs As PreferencesDTO) As Sydatra.Services.ServiceResponse _
		Implements IPersonalizationService.SavePreferences
			Return Me.Invoke(Function(service) service.SavePreferences(prefs))
		End Function

	End Class

	#End Region

End Namespace
