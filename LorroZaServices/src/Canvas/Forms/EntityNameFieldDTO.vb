' Holds three sealed BuiltInFieldDTO subclasses for entity name, parent and process fields, each
' inheriting the serialized IsReadOnly flag. The name field carries one string. The parent field
' carries the parent's ID, name, type icon and type name. The process field carries the process
' name plus key, stage and status icon and name pairs. Stage, status and parent IDs are nullable,
' while both EntityTypeID members are plain Integer.
#Region " References "
Imports System.Runtime.Serialization

#End Region

Namespace Canvas.Forms

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="EntityNameField")>
	Public NotInheritable Class EntityNameFieldDTO
		Inherits BuiltInFieldDTO

#Region " Declarations "

#End Region

#Region " Properties "

		<DataMember()>
		Public Property Value As String

#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="EntityParentField")>
	Public NotInheritable Class EntityParentFieldDTO
		Inherits BuiltInFieldDTO

#Region " Declarations "

#End Region

#Region " Properties "

		''' <summary>
		''' Nullable, so a payload without a parent ID arrives as Nothing rather than 0.
		''' </summary>
		<DataMember()>
		Public Property ParentID As System.Nullable(Of Integer)

		<DataMember()>
		Public Property ParentName As String

		<DataMember()>
		Public Property ParentTypeIcon As String

		<DataMember()>
		Public Property ParentTypeName As String

		''' <summary>
		''' A plain Integer, so if the payload omits it the member stays 0. That cannot be told
		''' apart from a sent value of 0.
		''' </summary>
		<DataMember()>
		Public Property EntityTypeID As Integer

		<DataMember()>
		Public Property IsRequiredByType As Boolean

#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="EntityProcessField")>
	Public NotInheritable Class EntityProcessFieldDTO
		Inherits BuiltInFieldDTO

#Region " Declarations "

#End Region

#Region " Properties "

		<DataMember()>
		Public Property EntityTypeID As Integer

		<DataMember()>
		Public Property ProcessName As String

		<DataMember()>
		Public Property KeyIcon As String

		<DataMember()>
		Public Property KeyName As String

		''' <summary>
		''' Nothing when no stage is sent. StageIcon and StageName are independent strings and are
		''' not cleared along with it.
		''' </summary>
		<DataMember()>
		Public Property StageID As System.Nullable(Of Integer)

		<DataMember()>
		Public Property StageIcon As String

		<DataMember()>
		Public Property StageName As String

		<DataMember()>
		Public Property StatusID As System.Nullable(Of Integer)

		<DataMember()>
		Public Property StatusIcon As String

		<DataMember()>
		Public Property StatusName As String

#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

End Namespace
