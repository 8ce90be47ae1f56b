' Carries a group's data over the service as the data contract named Group, with every property a
' data member. UsersAdded and UsersRemoved hold integer IDs and start as Nothing, because neither
' list is created here; the three dates are nullable.
Imports System.Runtime.Serialization

Namespace Security

  ''' <summary>
  ''' Represents a group.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="Group")> _
  Public NotInheritable Class GroupDTO

    ''' <summary>
    ''' Nullable, the same type that GroupServiceClient.AddGroup returns in its response.
    ''' </summary>
    <DataMember()> _
    Public Property Id As Integer?
    <DataMember()> _
    Public Property Name As String
    <DataMember()> _
    Public Property Description As String
    <DataMember()> _
    Public Property IsBuiltIn As Boolean
    <DataMember()> _
    Public Property IsEveryone As Boolean
    <DataMember()> _
    Public Property IsAdministrators As Boolean
    <DataMember()> _
    Public Property IsSystemAdministrators As Boolean
    <DataMember()> _
    Public Property CreatedBy As String
    <DataMember()> _
    Public Property CreatedDate As Date?
    <DataMember()> _
    Public Property ChangedBy As String
    <DataMember()> _
    Public Property ChangedDate As Date?
    <DataMember()> _
    Public Property LastSync As Date?
    <DataMember()> _
    Public Property UsersAdded As List(Of Integer)
    <DataMember()> _
    Public Property UsersRemoved As List(Of Integer)

  End Class

End Namespace
