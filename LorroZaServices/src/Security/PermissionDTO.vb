Imports System.Runtime.Serialization

Namespace Security

  ''' <summary>
  ''' Represents the information about a particular permission.
  ''' </summary>
  ''' <seealso cref="Permissions" />
  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")> _
  Public NotInheritable Class PermissionDTO

    <DataMember()> _
    Public Property Name As String
    ''' <summary>
    ''' Value is a plain Integer, so any combination of flag bits passes through unchanged,
    ''' including -1.
    ''' </summary>
    <DataMember()> _
    Public Property Value As Integer
    <DataMember()> _
    Public Property IsBasic As Boolean

  End Class

End Namespace
