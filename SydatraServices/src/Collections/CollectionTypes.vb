' Defines sealed list and dictionary types that serialize under fixed data-contract names, with
' set element names for items and for dictionary keys and values. Each constructor only forwards
' to the generic base, either empty or copying a given sequence. TagCollection maps string keys to
' arbitrary objects, and its KnownType attributes let the serializer accept the listed collection
' types as values. GetInteger and GetString read typed values from it and return Nothing when the
' key is absent.
Imports System.Runtime.Serialization
Imports Sydatra.Services.Collections

Namespace Collections
#Region " DateCollection "

	''' <summary>Represent a collection of <see cref="date">dates</see>.</summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", Name:="DateCollection", ItemName:="Item")> _
	Public NotInheritable Class DateCollection : Inherits List(Of Date)
		Public Sub New()
			MyBase.New()
		End Sub
		''' <summary>
		''' Copies the items in enumeration order, and a Nothing argument throws.
		''' </summary>
		Public Sub New(items As IEnumerable(Of Date))
			MyBase.New(items)
		End Sub
	End Class

#End Region
#Region " StringDictionary "

	''' <summary>Represent a collection of key/value string pairs.</summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", Name:="StringDictionary", ItemName:="Item", KeyName:="Key", ValueName:="Value")> _
	Public NotInheritable Class StringDictionary : Inherits Dictionary(Of String, String)
		Public Sub New()
			MyBase.New()
		End Sub
		''' <summary>
		''' The copy uses the default case-sensitive string comparer, whatever comparer the source
		''' dictionary used.
		''' </summary>
		Public Sub New(items As IDictionary(Of String, String))
			MyBase.New(items)
		End Sub
	End Class

#End Region
#Region " StringCollection "

	''' <summary>Represent a collection of string values.</summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", Name:="StringCollection", ItemName:="Item")> _
	Public NotInheritable Class StringCollection : Inherits List(Of String)
		Public Sub New()
			MyBase.New()
		End Sub
		Public Sub New(items As IEnumerable(Of String))
			MyBase.New(items)
		End Sub
	End Class

#End Region
#Region " IntegerCollection "

	''' <summary>Represent a collection of integer values.</summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", Name:="IntegerCollection", ItemName:="Item")> _
	Public NotInheritable Class IntegerCollection : Inherits List(Of Integer)
		Public Sub New()
			MyBase.New()
		End Sub
		Public Sub New(items As IEnumerable(Of Integer))
			MyBase.New(items)
		End Sub
	End Class

#End Region
#Region " GuidCollection "

	''' <summary>Represent a collection of guid values.</summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", Name:="GuidCollection", ItemName:="Item")> _
	Public NotInheritable Class GuidCollection : Inherits List(Of Guid)
		Public Sub New()
			MyBase.New()
		End Sub
		Public Sub New(items As IEnumerable(Of Guid))
			MyBase.New(items)
		End Sub
	End Class

#End Region
#Region " TagCollection "

	''' <summary>Represent an extendid property collection of :
	''' <list>
	''' <item>String values</item>
	''' <item>Integer values</item>
	''' <item>String dictionary</item>
	''' </list>
	''' </summary>
	<KnownType(GetType(GuidCollection))> _
	<KnownType(GetType(IntegerCollection))> _
	<KnownType(GetType(StringCollection))> _
	<KnownType(GetType(StringDictionary))> _
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Tag")> _
	Public NotInheritable Class TagCollection : Inherits Dictionary(Of String, Object)

		Public Sub New()
			MyBase.New()
		End Sub
		''' <summary>
		''' Copies every entry; a Nothing argument throws.
		''' </summary>
		Public Sub New(tags As IDictionary(Of String, Object))
			MyBase.New(tags)
		End Sub

		''' <summary>
		''' A Nothing key throws from TryGetValue. For a present key, VB conversion applies: a
		''' stored string "12" becomes 12, a stored Nothing becomes 0 rather than a null result, and
		''' a non-numeric string throws.
		''' </summary>
		Public Function GetInteger(key As String) As Integer?
			Dim value As Object = Nothing
			If Not Me.TryGetValue(key, value) Then Return Nothing
			Return CType(value, Integer)
		End Function

		''' <summary>
		''' A present value goes through VB string conversion, so a stored Integer 5 comes back as
		''' "5", while an absent key gives Nothing.
		''' </summary>
		Public Function GetString(key As String) As String
			Dim value As Object = Nothing
			If Not Me.TryGetValue(key, value) Then Return Nothing
			Return CType(value, String)
		End Function

	End Class

#End Region
End Namespace
