' Groups references around a script. FromCanvas uses a canvas reference collection, while
' FromScripts and ToScripts share ScriptReferenceCollection, whose items are written as Script
' elements. Each ScriptReferenceDTO gives a script's GUID, name and category along with a list of
' script IDs.
Imports System.Runtime.Serialization

Namespace Rules
  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class ScriptReferencesDTO

    <DataMember()> _
    Public Property FromCanvas As New LorroZa.Services.Canvas.CanvasReferenceCollection()

    <DataMember()> _
    Public Property FromScripts As New ScriptReferenceCollection()

    <DataMember()> _
    Public Property ToScripts As New ScriptReferenceCollection()

  End Class

  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class ScriptReferenceDTO

    ''' <summary>
    ''' ID is a non-nullable Guid, so it is always written, unlike the optional IDs in the other
    ''' request types.
    ''' </summary>
    <DataMember()> _
    Public Property ID As Guid

    <DataMember()> _
    Public Property Name As String

    <DataMember()> _
    Public Property Category As String

    ''' <summary>
    ''' Unlike the collections above, ScriptIDs has no initializer and stays Nothing until it is
    ''' set.
    ''' </summary>
    <DataMember()> _
    Public Property ScriptIDs As Sydatra.Services.Collections.GuidCollection

  End Class

  <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Script")>
  Public NotInheritable Class ScriptReferenceCollection
    Inherits List(Of ScriptReferenceDTO)

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(items As IEnumerable(Of ScriptReferenceDTO))
      MyBase.New(items)
    End Sub

  End Class
End Namespace
