' Holds a user's personalization settings as an ordered data contract and converts them to and
' from XML through ContractSerializer. After deserialization a hook replaces out-of-range scroll
' bar sizes and missing collections, so a freshly read instance has non-null lists, a folder map
' and format settings.
Imports System.Runtime.Serialization

Imports Sydatra.Core.Internals

Namespace Personalization

  <DataContract(Namespace:="http://schemas.example/v5.2/Core", Name:="Preferences")> _
  Public NotInheritable Class UserPreferences

#Region " Public Members "

    ''' <summary>
    ''' The Order values fix the element order in the XML, so changing them alters the serialized
    ''' form.
    ''' </summary>
    <DataMember(Order:=1)> _
    Public Property RecentEntities As RecentEntityList = New RecentEntityList

    <DataMember(Order:=2)> _
    Public Property RecentViews As RecentViewList = New RecentViewList

    <DataMember(Order:=3)> _
    Public Property ExplorerAncestorDisplayMode As Services.Personalization.AncestorDisplayMode = Services.Personalization.AncestorDisplayMode.None

    <DataMember(Order:=4)> _
    Public Property ContentListDoubleClickBehavior As Services.Personalization.DoubleClickBehavior = Services.Personalization.DoubleClickBehavior.Explorer

    <DataMember(Order:=5)> _
    Public Property GlobalDoubleClickBehavior As Services.Personalization.OnOpenBehavior = Services.Personalization.OnOpenBehavior.Explorer

    <DataMember(Order:=6)> _
    Public Property OpenLastViewedExplorerFolder As Boolean

    <DataMember(Order:=7)> _
    Public Property QuerySearchCategoryExclude As Integer = 56

    <DataMember(Order:=8)> _
    Public Property QuerySearchColumnMatch As Integer = 7

    <DataMember(Order:=9)> _
    Public Property QuerySearchExpandResults As Boolean

    <DataMember(Order:=10)> _
    Public Property LastViewedExplorerFolder As LastViewedFolderMap = New LastViewedFolderMap

    <DataMember(Order:=11)> _
    Public Property HubThemeID As Guid?

    <DataMember(Order:=12)> _
    Public Property ManageThemeID As Guid?

    <DataMember(Order:=13)> _
    Public Property CanvasThemeID As Guid?

    <DataMember(Order:=14)> _
    Public Property ScrollBarSize As Integer = 14

    <DataMember(Order:=15)> _
    Public Property OnCreateBehavior As Services.Personalization.OnCreateBehavior = Services.Personalization.OnCreateBehavior.Default

    <DataMember(Order:=16)> _
    Public Property XmlFormatSettings As XmlFormatSettings = New XmlFormatSettings

#End Region

#Region " Implementation "

    Friend Shared Function FromXML(ByVal xml As String) As UserPreferences
      ' Blank or whitespace input yields Nothing instead of reaching the serializer.
      Return If(String.IsNullOrWhiteSpace(xml), Nothing, ContractSerializer.FromXML(Of UserPreferences)(xml))
    End Function

    Friend Shared Function ToXML(ByVal obj As UserPreferences) As String
      ' A Nothing instance yields Nothing without calling the serializer.
      Return If(obj Is Nothing, Nothing, ContractSerializer.ToXML(obj, False))
    End Function

    ''' <summary>
    ''' Runs once deserialization finishes, repairing values the XML left invalid or unset before
    ''' the instance is handed back.
    ''' </summary>
    <OnDeserialized()> _
    Private Sub OnDeserialized(ByVal ctx As StreamingContext)
      ' Sizes outside 8 through 25 fall back to 14; e.g. 30 becomes 14, while 8 and 25 are kept.
      If (ScrollBarSize < 8 OrElse ScrollBarSize > 25) Then
        ScrollBarSize = 14
      End If
      ' Null settings and collections are replaced with empty instances, so callers of
      ' RecentEntities and similar members get an object after loading.
      If XmlFormatSettings Is Nothing Then
        XmlFormatSettings = New XmlFormatSettings
      End If
      If RecentEntities Is Nothing Then
        RecentEntities = New RecentEntityList
      End If
      If RecentViews Is Nothing Then
        RecentViews = New RecentViewList
      End If
      If LastViewedExplorerFolder Is Nothing Then
        LastViewedExplorerFolder = New LastViewedFolderMap
      End If
    End Sub

#End Region

  End Class

End Namespace
