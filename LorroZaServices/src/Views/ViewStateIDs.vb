Imports System.Runtime.Serialization

Namespace Views

  ''' <summary>
  ''' Represents a dictionary of custom view IDs and associated view state IDs.
  ''' </summary>
  <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="View", KeyName:="CID", ValueName:="SID")>
  Public NotInheritable Class ViewStateIDs
    Inherits Dictionary(Of String, String)

  End Class

End Namespace
