' Settings panel for the file properties dialog. Load fills seven ordered, locked, string-edited
' fields from the target's ID, its name and named entries in its Properties.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Files

    <ResourceAssignment(GetType(LorroZa.Web.Resources.Features), "FileSettings")>
    Public Class FilePropertiesSettingsFeature
        Inherits Feature(Of FilePropertiesDialogUIO)

        Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

#Region "== Canvas Settings =="

        ''' <summary>
        ''' Order gives positions 1 to 7, and each field carries Lock and StringEditor.
        ''' </summary>
        <Order(1)>
        <Lock>
        <StringEditor>
        Public Property Id As Integer
        <Order(2)>
        <Lock>
        <StringEditor>
        Public Property FileName As String
        <Order(3)>
        <Lock>
        <StringEditor>
        Public Property FileType As String
        <Order(4)>
        <Lock>
        <StringEditor>
        Public Property FileSize As String
        <Order(5)>
        <Lock>
        <StringEditor>
        Public Property MimeType As String
        <Order(6)>
        <Lock>
        <StringEditor>
        Public Property CreatedBy As String
        <Order(7)>
        <Lock>
        <StringEditor>
        Public Property CreatedDate As String

#End Region

        Public Overrides Sub Load()
            ' Target.EntityID must be set; .Value throws on Nothing.
            Id = Target.EntityID.Value
            FileName = Target.EntityName
            CreatedBy = Target.Properties.GetValue(Of String)("CreatedBy")
            ' CreatedDate is read as a Date, then formatted with the current culture's default
            ' ToString.
            CreatedDate = Target.Properties.GetValue(Of Date)("CreatedDate").ToString()
            FileSize = Target.Properties.GetValue(Of String)("FileSize")
            FileType = Target.Properties.GetValue(Of String)("FileType")
            MimeType = Target.Properties.GetValue(Of String)("MimeType")
        End Sub

    End Class

End Namespace
