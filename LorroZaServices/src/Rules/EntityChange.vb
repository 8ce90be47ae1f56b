' Holds one change record: an Int32 ID, a name, an icon string and the flags IsEntity and
' IsExplorer. All five are data members, written with fully qualified attribute names instead of
' imports.
Namespace Rules
  <System.Runtime.Serialization.DataContractAttribute(Namespace:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class EntityChange

#Region " Properties "
    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property ID As Int32

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Name As String

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Icon As String

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property IsEntity As Boolean

    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property IsExplorer As Boolean

#End Region
  End Class

End Namespace
