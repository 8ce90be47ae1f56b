' Carries a request to delete list rows. It holds the IDs of the rows to remove plus an entity and
' a folder, both nullable so a client may omit them.
#Region " References "
Imports System
Imports System.Collections.Generic
Imports System.Runtime.Serialization


#End Region

Namespace Canvas.Forms

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class DeleteListDataRequest

#Region " Declarations "

#End Region

#Region " Properties "

		<DataMember()>
		Public Property EntityID As System.Nullable(Of Integer)

		<DataMember()>
		Public Property FolderID As System.Nullable(Of Integer)

		''' <summary>
		''' Nothing when omitted, which is distinct from an empty list containing no IDs.
		''' </summary>
		<DataMember()>
		Public Property RowIDs As List(Of Integer)


#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#End Region

#Region " Event Handlers "

#End Region

	End Class

End Namespace
