' Presents the repository settings as an ordered form: root path first, then files per container
' with editor bounds of 100 to 10000, then recovery age with bounds of 1 to 365 days. Load copies
' the three values from the RepositoryUIO target into the editor properties, and Save writes them
' back, so the arbiter's Commit sees the edited values.
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Storage
<ResourceAssignment(GetType(Features), "Repository")>
Public Class RepositoryFeature
    Inherits Feature(Of RepositoryUIO)

    Public Sub New(context As TargetContext)
        MyBase.New(context)
    End Sub

    ' Properties
    <Order(1)>
    <StringEditor>
    Public Property RootPath As String

    <Order(2)>
    <IntegerEditor(MinValue:=100, MaxValue:=10000)>
    Public Property FilesPerContainer As Integer

    <Order(3)>
    <IntegerEditor(MinValue:=1, MaxValue:=365)>
    Public Property RecoveryAgeDays As Integer

    ' Methods
    Public Overrides Sub Load()
        FilesPerContainer = Target.FilesPerContainer
        RecoveryAgeDays = Target.RecoveryAgeDays
        RootPath = Target.RootPath
    End Sub

    Public Overrides Sub Save()
        Target.FilesPerContainer = FilesPerContainer
        Target.RecoveryAgeDays = RecoveryAgeDays
        Target.RootPath = RootPath
    End Sub
End Class
End Namespace
