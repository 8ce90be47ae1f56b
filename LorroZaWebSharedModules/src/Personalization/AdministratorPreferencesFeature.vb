' Lets an administrator edit the XML formatting preferences held in a PreferencesUIO target. Load
' copies the indent characters, indent width and new-line-on-attributes values from
' Target.XmlFormatSettings into the three editor properties, and Save writes them back to that
' same object. MeetsLoadConditions limits the feature to targets whose IsAdmin is true.
' SetInitializationData supplies the named option lists that the ListEditor attributes point to.
Imports Sydatra.Services
Imports LorroZa.Services.Personalization
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Personalization
    <ResourceAssignment(GetType(Features), "AdminPreference")>
    Public Class AdministratorPreferencesFeature
        Inherits Feature(Of PreferencesUIO)

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        <Order(1)>
        <OnChangePostback(False)>
        <ListEditor("indentCharsList")>
        Public Property IndentChars As IndentChars

        <Order(2)>
        <Ignore("UsingTabs", True)>
        <ListEditor("indentSpacesList")>
        Public Property IndentSpaces As Integer

        <Order(3)>
        <BooleanEditor("Yes", "No")>
        Public Property NewLineOnAttributes As Boolean

        Public Overrides Sub Load()
            Dim XmlFormatSettings As XmlFormatSettingsUIO = Target.XmlFormatSettings

            IndentChars = XmlFormatSettings.IndentChars
            IndentSpaces = XmlFormatSettings.IndentSpaces
            NewLineOnAttributes = XmlFormatSettings.NewLineOnAttributes
            ' This only clears the local variable, and the target's settings object is left as it
            ' was.
            XmlFormatSettings = Nothing
        End Sub

        Public Overrides Sub Save()
            Dim XmlFormatSettings As XmlFormatSettingsUIO = Target.XmlFormatSettings
            XmlFormatSettings.IndentChars = IndentChars
            XmlFormatSettings.IndentSpaces = IndentSpaces
            XmlFormatSettings.NewLineOnAttributes = NewLineOnAttributes
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Target.IsAdmin
        End Function

        ''' <summary>
        ''' These keys match the names given in the ListEditor attributes on IndentChars and
        ''' IndentSpaces.
        ''' </summary>
        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
            data.Add("indentCharsList", New EditorList() From {
                New EditorListItem("Tabs", 0),
                New EditorListItem("Spaces", 1)
            })

            Dim IndentSpacesList As New EditorList()
            ' Builds nine choices, 0 through 8 inclusive, each using its number as both the text
            ' and the value.
            For i As Integer = 0 To 8
                IndentSpacesList.Add(New EditorListItem(i.ToString(), i))
            Next

            data.Add("indentSpacesList", IndentSpacesList)
        End Sub

        ''' <summary>
        ''' Checks the stored setting on Target, not the IndentChars property being edited, against
        ''' Tabs.
        ''' </summary>
        Private Function UsingTabs() As Boolean
            Return Target.XmlFormatSettings.IndentChars = IndentChars.Tabs
        End Function
    End Class
End Namespace
