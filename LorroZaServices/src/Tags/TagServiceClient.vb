Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks
Imports LorroZa.Services.Expressions
Imports LorroZa.Services.Processes
Imports System
Imports System.Runtime.Serialization

Namespace Tags
#Region " TagReferencesDTO "

	''' <summary>Stores a collection of references to a tag.</summary>
	<DataContract(Namespace:="http://schemas.prospects.example/v5.3.0/services")> _
	Public NotInheritable Class TagReferencesDTO

#Region " Properties "

		<DataMember> _
		Public Property FromDecisions As DecisionReferenceCollection

		<DataMember> _
		Public Property FromExpressions As ExpressionReferenceCollection

#End Region

	End Class

#End Region

#Region " DeleteRequest "

	''' <summary>Stores a request to delete one or more tags.</summary>
	<DataContract(Namespace:="http://schemas.prospects.example/v5.3.0/services")> _
	Public NotInheritable Class DeleteRequest

#Region " Properties "

		''' <summary>
		''' Set only after the calling application has user confirmation, as the constructor
		''' documents.
		''' </summary>
		<DataMember> _
		Public Property Confirmed As Boolean


		''' <summary>
		''' The serializer runs neither constructors nor initializers, so a deserialized request can
		''' hold Nothing here when the element is absent.
		''' </summary>
		<DataMember> _
		Public Property TagIDs As GuidCollection = New GuidCollection()

#End Region

#Region " Constructors "

		''' <summary>Creates a new instance of the <see cref="DeleteRequest" /> class.</summary>
		Public Sub New()
		End Sub

		''' <summary>Creates a new instance of the <see cref="DeleteRequest" /> class.</summary>
		''' <param name="tagIDs">An <see cref="IEnumerable(Of Guid)" /> collection of tag IDs.</param>
		''' <param name="confirmed">A <see cref="Boolean" /> value indicating whether the calling application has obtained confirmation from the user.</param>
		Public Sub New(tagIDs As IEnumerable(Of Guid), confirmed As Boolean)
			Me.Confirmed = confirmed
			' The IDs are appended to the collection created by the initializer, so that
			' initializer must stay in place for this line to work.
			Me.TagIDs.AddRange(tagIDs)
		End Sub

#End Region

	End Class

#End Region

#Region " Client "

	''' <summary>Serves as the client-side interface for <see cref="ITagService" />.</summary>
	Public NotInheritable Class TagServiceClient
		Inherits ServiceClient(Of ITagService)
		Implements ITagService

		''' <summary>
		''' The result is a nullable Guid, so callers must handle a response that carries no ID.
		''' </summary>
		Public Function AddTag(tag As TagDTO) As ServiceResponse(Of Guid?) Implements ITagService.AddTag
			Return Me.Invoke(Function(service) service.AddTag(tag))
		End Function

		''' <summary>
		''' Deletion returns a TaskDTO rather than a plain status.
		''' </summary>
		Public Function DeleteTags(req As DeleteRequest) As ServiceResponse(Of TaskDTO) Implements ITagService.DeleteTags
			Return Me.Invoke(Function(service) service.DeleteTags(req))
		End Function

		Public Function LoadTag(tagID As Guid) As ServiceResponse(Of TagDTO) Implements ITagService.LoadTag
			Return Me.Invoke(Function(service) service.LoadTag(tagID))
		End Function

		''' <summary>
		''' Same operation name as the Guid overload, but the lookup is by tag name.
		''' </summary>
		Public Function LoadTag(name As String) As ServiceResponse(Of TagDTO) Implements ITagService.LoadTag
			Return Me.Invoke(Function(service) service.LoadTag(name))
		End Function

		Public Function SaveTag(tag As TagDTO) As ServiceResponse Implements ITagService.SaveTag
			Return Me.Invoke(Function(service) service.SaveTag(tag))
		End Function

		''' <summary>
		''' References are split into decision and expression collections, either of which may be
		''' Nothing.
		''' </summary>
		Public Function GetReferences(tagID As Guid) As ServiceResponse(Of TagReferencesDTO) Implements ITagService.GetReferences
			Return Me.Invoke(Function(service) service.GetReferences(tagID))
		End Function

	End Class

#End Region

End Namespace
