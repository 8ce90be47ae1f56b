' Describes a batch field on a form. It is a FormFieldDTO subclass that adds the context, scope,
' entity, view, selection and filter settings sent with it. It reports itself as destroyable
' through a non-serialized override.
#Region " References "
Imports System.Collections.Generic
Imports LorroZa.Services.Canvas.Views
Imports System.Runtime.Serialization

#End Region

Namespace Canvas.Forms

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="BatchField")>
	Public NotInheritable Class BatchFieldDTO : Inherits FormFieldDTO

#Region " Declarations "
		Public Enum [Error]
			ContextID
		End Enum

#End Region

#Region " Properties "

		<DataMember()> _
		Public Property ContextID As String

		<DataMember()> _
		Public Property Scope As BatchFieldScope

		<DataMember(), Dynamic()> _
		Public Property EntityID As System.Nullable(Of Integer)

		<DataMember()> _
		Public Property ViewID As System.Nullable(Of Integer)

		''' <summary>
		''' Nullable, so a payload without MaxItems yields Nothing rather than 0.
		''' </summary>
		<DataMember()> _
		Public Property MaxItems As System.Nullable(Of Integer)

		''' <summary>
		''' Nothing if the payload omits it, so iterating without a null check throws on such
		''' payloads.
		''' </summary>
		<DataMember()> _
		Public Property SelectedIDs As List(Of Integer)

		<DataMember()> _
		Public Property SelectIdentities As Boolean

		<DataMember()> _
		Public Property ViewStateID As String

		<DataMember()> _
		Public Property ContextFilters As ContextFilterCollection

#End Region

#Region " Constructors "
#End Region

#Region " Methods "
#End Region

#Region " Event Handlers "
#End Region

		''' <summary>
		''' Has no DataMember, so it is fixed at True on both sides and never serialized.
		''' </summary>
		Public Overrides ReadOnly Property IsDestroyable As Boolean
			Get
				Return True
			End Get
		End Property

	End Class


End Namespace
