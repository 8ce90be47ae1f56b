' Defines the data contracts and client proxy for a rule scripting service: script records,
' execution results, tags with colours, and fixed event identifiers. RuleServiceClient implements
' IRuleService by sending each call through the inherited Invoke helper as a lambda. The result
' DTOs such as ScriptResponse and RuleScriptDTO come back inside ServiceResponse wrappers. Every
' contract shares one XML namespace, so the two ends of the connection must agree on it and on the
' member names for values to round-trip.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks

Namespace Rules

	''' <summary>
	''' Result of running rules: the entity changes, context values, an optional prompt or redirect,
	''' and any alerts and errors the scripts produced.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public Class ScriptResponse

		<DataMember()>
		Public Property EntityChanges As EntityChanges

		<DataMember()>
		Public Property EventName As String

		<DataMember()>
		Public Property Context As ContextValueCollection

		<DataMember()>
		Public Property Prompt As PromptDTO

		<DataMember()>
		Public Property Redirect As RedirectDTO

		<DataMember()>
		Public Property ScriptAlerts As ScriptAlerts

		<DataMember()>
		Public Property ScriptErrors As ScriptErrors

		''' <summary>
		''' Derived flag: true only when EntityChanges is non-null and holds at least one item. It
		''' is a DataMember so the flag travels on the wire. The setter is empty because the data
		''' contract serializer needs a settable property, so an incoming value is dropped and the
		''' getter recomputes it from the collection.
		''' </summary>
		<DataMember()>
		Public Property HasEntityChanges As Boolean
			Get
				Return (Me.EntityChanges IsNot Nothing AndAlso Me.EntityChanges.Count > 0)
			End Get
			Set(value As Boolean)
			End Set
		End Property

		''' <summary>
		''' Same pattern as HasEntityChanges. A null ScriptAlerts and an empty one both give False,
		''' and a list with one alert gives True.
		''' </summary>
		<DataMember()>
		Public Property HasScriptAlerts As Boolean
			Get
				Return (Me.ScriptAlerts IsNot Nothing AndAlso Me.ScriptAlerts.Count > 0)
			End Get
			Set(value As Boolean)
			End Set
		End Property

		''' <summary>
		''' Same pattern again, applied to ScriptErrors; any incoming value is ignored in favour of
		''' the count.
		''' </summary>
		<DataMember()>
		Public Property HasScriptErrors As Boolean
			Get
				Return (Me.ScriptErrors IsNot Nothing AndAlso Me.ScriptErrors.Count > 0)
			End Get
			Set(value As Boolean)
			End Set
		End Property

	End Class

	''' <summary>
	''' List of alert messages that serializes each string as an Alert element rather than the
	''' default item name.
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Alert")>
	Public NotInheritable Class ScriptAlerts
		Inherits List(Of String)

		''' <summary>
		''' The parameterless constructor lets the serializer create the list before it fills it.
		''' </summary>
		Public Sub New()
		End Sub
		''' <summary>
		''' Copies the given strings into the new list, for example when building a response from an
		''' existing sequence.
		''' </summary>
		Public Sub New(items As IEnumerable(Of String))

			MyBase.New(items)
		End Sub
	End Class

	''' <summary>
	''' Same shape as ScriptAlerts, but each message is written as an Error element.
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Error")>
	Public NotInheritable Class ScriptErrors
		Inherits List(Of String)

		Public Sub New()
		End Sub
		Public Sub New(items As IEnumerable(Of String))

			MyBase.New(items)
		End Sub

	End Class

	''' <summary>
	''' Fixed identifiers for rule events, grouped by the kind of thing the event concerns. They are
	''' Shared ReadOnly fields because Visual Basic does not allow a Guid constant. Compare against
	''' these fields rather than copying the literals, so all callers share one value.
	''' </summary>
	Public NotInheritable Class RuleEvent

		''' <summary>
		''' Identifiers for the two points around an execution, one before and one after.
		''' </summary>
		Public NotInheritable Class Decision

			Public Shared ReadOnly BeforeExecute As Guid = New Guid("{1AED632D-9134-47DD-8BE9-E0D5439A2A52}")
			Public Shared ReadOnly AfterExecute As Guid = New Guid("{94669768-D2C6-4430-874D-F434DB06B6D2}")
		End Class
		''' <summary>
		''' Identifiers for changes to an entity's lifecycle and position.
		''' </summary>
		Public NotInheritable Class Entity

			Public Shared ReadOnly Create As Guid = New Guid("{E4A538FA-FCEC-4FAE-ABB0-4A4F54F4DD6A}")
			Public Shared ReadOnly Edit As Guid = New Guid("{F2B0222B-716A-4D3A-9AF9-2F4BA8B55E87}")
			Public Shared ReadOnly Delete As Guid = New Guid("{E9019428-06F8-4274-A318-7955B33CEF4C}")
			Public Shared ReadOnly Restore As Guid = New Guid("{91794449-2F45-47BA-94A9-A2491686078A}")
			Public Shared ReadOnly Activate As Guid = New Guid("{97C067C2-62D1-4B1E-8201-7069032D733A}")
			Public Shared ReadOnly Deactivate As Guid = New Guid("{C590F8C8-330B-40D7-B794-E228F934E8AF}")
			Public Shared ReadOnly Reparent As Guid = New Guid("{7BB7F9E4-DE01-4EFF-96FB-56205152A0F0}")
		End Class
		''' <summary>
		''' Identifiers for file operations. Move stands in for Reparent here.
		''' </summary>
		Public NotInheritable Class File

			Public Shared ReadOnly Create As Guid = New Guid("{CA2FA06E-A918-4A99-8643-FE8F81B3C7A2}")
			Public Shared ReadOnly Edit As Guid = New Guid("{A432B443-C1BC-417F-B8C5-76A38F493E33}")
			Public Shared ReadOnly Delete As Guid = New Guid("{F94F8A3A-37A4-44F4-9A10-18B5A5BD6F26}")
			Public Shared ReadOnly Restore As Guid = New Guid("{A7C70D7D-143D-4BF5-8F98-0AE96AD2F427}")
			Public Shared ReadOnly Move As Guid = New Guid("{A09060C4-47FA-47AE-9D13-049212F1A6D1}")
		End Class
		''' <summary>
		''' List items only get create, edit and delete identifiers.
		''' </summary>
		Public NotInheritable Class ListItem

			Public Shared ReadOnly Create As Guid = New Guid("{56155F5D-9364-4FBA-9A44-0DE0288FA68D}")
			Public Shared ReadOnly Edit As Guid = New Guid("{1E4A0E4F-31FA-499A-8121-68ADAAA96115}")
			Public Shared ReadOnly Delete As Guid = New Guid("{AFB15CC6-5D30-4CA4-A65E-398AAE6C3E7F}")
		End Class
		''' <summary>
		''' Only edits raise a variable event.
		''' </summary>
		Public NotInheritable Class Variable

			Public Shared ReadOnly Edit As Guid = New Guid("{9E148371-0C1E-4027-868C-97063741810E}")
		End Class

	End Class

	''' <summary>
	''' A stored rule script. On the wire it is named RuleScript, so renaming the class leaves the
	''' contract alone, but changing Name would not. HasNotLogged marks the class as having members
	''' flagged NotLogged.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="RuleScript"), HasNotLogged>
	Public NotInheritable Class RuleScriptDTO

		<DataMember()>
		Public Property Id As Guid?

		<DataMember()>
		Public Property Category As String

		<DataMember()>
		Public Property Name As String

		<DataMember()>
		Public Property Description As String

		''' <summary>
		''' The script body. It is the only member here flagged NotLogged.
		''' </summary>
		<DataMember(), NotLogged>
		Public Property Content As String

		<DataMember()>
		Public Property IsBuiltIn As Boolean

		<DataMember()>
		Public Property CreatedBy As String

		<DataMember()>
		Public Property CreatedDate As Date?

		<DataMember()>
		Public Property ChangedBy As String

		<DataMember()>
		Public Property ChangedDate As Date?

	End Class


	''' <summary>
	''' Client proxy. Every member forwards its arguments unchanged to the matching IRuleService
	''' operation through Invoke and returns that response as is. Because the class also implements
	''' IRuleService, callers can hold it through the interface. A new operation on the interface
	''' needs one more forwarding method of the same shape.
	''' </summary>
	Public NotInheritable Class RuleServiceClient
		Inherits ServiceClient(Of IRuleService)
		Implements IRuleService


		Public Function AddScript(script As RuleScriptDTO) As ServiceResponse(Of Guid?) Implements IRuleService.AddScript

			' The lambda captures script, and Invoke passes in the service instance it calls.
			Return Me.Invoke(Of ServiceResponse(Of Guid?))(Function(service) service.AddScript(script))
		End Function

		''' <summary>
		''' This one and the other operations that return TaskDTO hand back a task record rather
		''' than the work's own result.
		''' </summary>
		Public Function BatchExecuteRules(req As BatchExecuteRequest) As ServiceResponse(Of TaskDTO) Implements IRuleService.BatchExecuteRules

			Return Me.Invoke(Of ServiceResponse(Of TaskDTO))(Function(service) service.BatchExecuteRules(req))
		End Function

		Public Function DeleteScripts(req As DeleteRulesRequest) As ServiceResponse(Of TaskDTO) Implements IRuleService.DeleteScripts

			Return Me.Invoke(Of ServiceResponse(Of TaskDTO))(Function(service) service.DeleteScripts(req))
		End Function

		''' <summary>
		''' Only this operation returns the ScriptResponse defined above. ExecuteRulesTask takes the
		''' same request but returns a TaskDTO.
		''' </summary>
		Public Function ExecuteRules(req As ExecuteRequest) As ServiceResponse(Of ScriptResponse) Implements IRuleService.ExecuteRules

			Return Me.Invoke(Of ServiceResponse(Of ScriptResponse))(Function(service) service.ExecuteRules(req))
		End Function

		Public Function ExecuteRulesTask(req As ExecuteRequest) As ServiceResponse(Of TaskDTO) Implements IRuleService.ExecuteRulesTask

			Return Me.Invoke(Of ServiceResponse(Of TaskDTO))(Function(service) service.ExecuteRulesTask(req))
		End Function

		Public Function FormatScript(content As String) As ServiceResponse(Of ScriptContentDTO) Implements IRuleService.FormatScript

			Return Me.Invoke(Of ServiceResponse(Of ScriptContentDTO))(Function(service) service.FormatScript(content))

		End Function

		Public Function GetAuditContent(auditID As Long) As ServiceResponse(Of AuditContentDTO) Implements IRuleService.GetAuditContent
			Return Me.Invoke(Of ServiceResponse(Of AuditContentDTO))(Function(service) service.GetAuditContent(auditID))
		End Function

		Public Function GetAuditHistory(scriptID As Guid, maxResults As Integer) As ServiceResponse(Of AuditHistoryDTO) Implements IRuleService.GetAuditHistory

			Return Me.Invoke(Of ServiceResponse(Of AuditHistoryDTO))(Function(service) service.GetAuditHistory(scriptID, maxResults))
		End Function

		Public Function GetReferences(scriptIDs As GuidCollection) As ServiceResponse(Of ScriptReferencesDTO) Implements IRuleService.GetReferences

			Return Me.Invoke(Of ServiceResponse(Of ScriptReferencesDTO))(Function(service) service.GetReferences(scriptIDs))
		End Function

		Public Function GetCanvasReferenceTree() As ServiceResponse(Of ReferenceTreeNodeCollection) Implements IRuleService.GetCanvasReferenceTree
			Return Me.Invoke(Of ServiceResponse(Of ReferenceTreeNodeCollection))(Function(service) service.GetCanvasReferenceTree())
		End Function
		Public Function GetScriptReferenceTree() As ServiceResponse(Of ReferenceTreeNodeCollection) Implements IRuleService.GetScriptReferenceTree
			Return Me.Invoke(Of ServiceResponse(Of ReferenceTreeNodeCollection))(Function(service) service.GetScriptReferenceTree())
		End Function

		''' <summary>
		''' The content flag is passed straight through to the service.
		''' </summary>
		Public Function LoadScript(scriptID As Guid, content As Boolean) As ServiceResponse(Of RuleScriptDTO) Implements IRuleService.LoadScript

			Return Me.Invoke(Of ServiceResponse(Of RuleScriptDTO))(Function(service) service.LoadScript(scriptID, content))
		End Function

		Public Function PackScripts() As ServiceResponse(Of TaskDTO) Implements IRuleService.PackScripts
			Return Me.Invoke(Of ServiceResponse(Of TaskDTO))(Function(service) service.PackScripts())
		End Function

		''' <summary>
		''' The confirmed flag is forwarded untouched. The service returns a ScriptContentDTO, the
		''' same type FormatScript returns.
		''' </summary>
		Public Function SaveScript(script As RuleScriptDTO, confirmed As Boolean) As ServiceResponse(Of ScriptContentDTO) Implements IRuleService.SaveScript

			Return Me.Invoke(Of ServiceResponse(Of ScriptContentDTO))(Function(service) service.SaveScript(script, confirmed))
		End Function

		Public Function UnPackScripts(req As ImportRequest) As ServiceResponse(Of TaskDTO) Implements IRuleService.UnPackScripts

			Return Me.Invoke(Of ServiceResponse(Of TaskDTO))(Function(service) service.UnPackScripts(req))
		End Function

	End Class


	''' <summary>
	''' A label that can be attached to scripts. It carries both a colour string and an RGB value.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class RuleScriptTagDTO

		<DataMember()>
		Public Property ID As Guid?

		<DataMember()>
		Public Property Name As String

		<DataMember()>
		Public Property Description As String

		<DataMember()>
		Public Property Color As String

		<DataMember()>
		Public Property RGB As RGBColorDTO
	End Class

	''' <summary>
	''' Colour as three integer channels plus a single-precision A channel.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class RGBColorDTO

#Region " Methods "

		Public Sub New()
			' default constructor needed for serialization.
		End Sub

#End Region

#Region " Properties "

		''' <summary>
		''' Explicit Order values fix the element sequence as R, G, B, then A. Reordering the
		''' properties in source does not change it, but renumbering them does.
		''' </summary>
		<DataMember(Order:=1)>
		Public Property R() As Integer

		<DataMember(Order:=2)>
		Public Property G() As Integer

		<DataMember(Order:=3)>
		Public Property B() As Integer

		<DataMember(Order:=4)>
		Public Property A() As Single

#End Region

	End Class

	''' <summary>
	''' List of tags serialized as Tag elements. It declares no constructors, so only the implicit
	''' parameterless one exists.
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Tag")>
	Public NotInheritable Class RuleScriptTagListDTO
		Inherits List(Of RuleScriptTagDTO)

	End Class

End Namespace
