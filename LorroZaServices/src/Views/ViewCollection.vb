Imports System.Runtime.Serialization

Namespace Views
''' <summary>
''' Represents a view request.
''' </summary>
<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
Public NotInheritable Class ViewInfoRequest

  ''' <summary>
  ''' Gets or sets the ID of the view.
  ''' </summary>
  <DataMember()>
  Public Property ID As Nullable(Of Integer)

  ''' <summary>
  ''' Gets or sets a custom ID for views that are defined by schema.
  ''' </summary>
  <DataMember()>
  Public Property CustomID As String

  ''' <summary>
  ''' Gets or sets a value indicating whether this instance is editor.
  ''' </summary>
  <DataMember()>
  Public Property IsEditor As Boolean

End Class

''' <summary>
''' Represents view information.
''' </summary>
<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
Public NotInheritable Class ViewInfoDTO

    ''' <summary>
    ''' Gets or sets the ID.
    ''' </summary>
    <DataMember()>
    Public Property ID As Integer

  ''' <summary>
  ''' Gets or sets the name.
  ''' </summary>
    <DataMember()>
    Public Property Name As String

  ''' <summary>
  ''' Gets or sets the view state ID.
  ''' </summary>
    <DataMember()>
    Public Property ViewStateID As String

End Class

''' <summary>
''' Represents a view reset.
''' </summary>
<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
Public NotInheritable Class ViewResetRequest

  ''' <summary>
  ''' Gets or sets the user IDs.
  ''' </summary>
  <DataMember()>
  Public Property UserIDs As Sydatra.Services.Collections.IntegerCollection = New Sydatra.Services.Collections.IntegerCollection

  ''' <summary>
  ''' Gets or sets the view IDs.
  ''' </summary>
  <DataMember()>
  Public Property ViewIDs As Sydatra.Services.Collections.IntegerCollection = New Sydatra.Services.Collections.IntegerCollection

End Class

End Namespace
