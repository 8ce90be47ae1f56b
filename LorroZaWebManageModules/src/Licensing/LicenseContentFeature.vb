' Shows a license's content in a read-only text editor. Load copies the content from the target
' into the feature.
Imports System.Web.Mvc
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Licensing

    <AceTextEditor("Content", [ReadOnly]:=True)>
    Public Class LicenseContentFeature
        Inherits Feature(Of LicenseUIO)

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        ''' <summary>
        ''' Lets MVC model binding accept HTML markup in this value instead of rejecting it during
        ''' request validation.
        ''' </summary>
        <AllowHtml>
        Public Property Content As String

        Public Overrides Sub Load()
            Me.Content = Me.Target.Content
        End Sub

    End Class

End Namespace
