' Defines the wire contracts for a report. ReportDTO carries the report's identity, scope, data
' string and a keyed set of values. ReportValueCollection maps string keys to ReportValueDTO
' entries, and each entry pairs an untyped Value with a ValueType string. All three share one
' contract namespace, so a client must match it exactly to exchange them.
#Region " References "
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports Sydatra.ComponentModel
Imports Sydatra.Services.Library


#End Region

Namespace Canvas.Common

	''' <summary>
	''' The Name "Report" fixes the wire element name, so renaming the class leaves the contract
	''' unchanged. Renaming any DataMember property, however, changes what clients must send.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="Report")>
	Public NotInheritable Class ReportDTO
		Inherits CachedElementDTO

#Region " Declarations "

#End Region

#Region " Properties "
		<DataMember()>
		Public Property ReportID As System.Nullable(Of Integer)

		<DataMember()>
		Public Property ReportName As String

		<DataMember()>
		Public Property Scope As ReportScope

		<DataMember(), Dynamic()>
		Public Property EntityID As System.Nullable(Of Integer)

		<DataMember()>
		Public Property Data As String

		<DataMember()>
		Public Property UseTheme As Boolean

		''' <summary>
		''' Nothing when the payload omits it. DataContractSerializer builds objects without running
		''' constructors, and nothing here creates a default collection.
		''' </summary>
		<DataMember()>
		Public Property Values As ReportValueCollection

#End Region
		Public Enum [Error]
			ReportID
		End Enum
#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	''' <summary>
	''' Value is typed Object, so the serializer accepts only runtime types it knows. These
	''' KnownType entries let Value hold lists of the six listed element types, for example a
	''' List(Of Int32) holding 1 and 2.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	<KnownType(GetType(System.Collections.Generic.List(Of Boolean)))>
	<KnownType(GetType(System.Collections.Generic.List(Of DateTime)))>
	<KnownType(GetType(System.Collections.Generic.List(Of Decimal)))>
	<KnownType(GetType(System.Collections.Generic.List(Of Int32)))>
	<KnownType(GetType(System.Collections.Generic.List(Of Int64)))>
	<KnownType(GetType(System.Collections.Generic.List(Of String)))>
	Public NotInheritable Class ReportValueDTO

#Region " Declarations "

#End Region

#Region " Properties "

		<DataMember()>
		Public Property Value As Object

		<DataMember()>
		Public Property ValueType As String


#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	''' <summary>
	''' Serializes as repeated Item elements, each with an ID key and a Value. The default
	''' Dictionary comparer is used, so "Total" and "total" are distinct keys, and calling Add with
	''' an existing key throws.
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", KeyName:="ID", ItemName:="Item", ValueName:="Value")>
	Public NotInheritable Class ReportValueCollection
		Inherits Dictionary(Of String, ReportValueDTO)

#Region " Declarations "

#End Region

#Region " Properties "

#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

End Namespace
