' Edits a file-explorer folder: which entities it lists and whether it uses the built-in view or a
' custom one. LoadForm reads the mode and view flag and picks ViewId from one of two form fields
' based on that flag. SaveForm writes back only the mode and the flag. SetInitializationData
' provides the mode options, keyed to the ExplorerMode editor.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Services.Explorer.Model
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.Resources

Namespace ExplorerModel
    <ResourceAssignment(GetType(Features), "DocumentExplorer")>
    Public Class ExplorerFolderDocumentExplorer
        Inherits ExplorerFolderBaseFeature


        Public Sub New(ByVal target As TargetContext)
            MyBase.New(target)
        End Sub

        <Order(1), ListEditor("explorerModes")>
        Public Property ExplorerMode As FileExplorerMode

        <Order(1),
        OnChangePostback(False),
        BooleanEditor("Built-In View", "Custom View")>
        Public Property UseBuiltInView As Boolean

        <Order(2),
        Ignore("ShouldDisplayCustomViewEditor", False),
        ViewEditor>
        Public Property ViewId As Integer

        Private ReadOnly Property Form As FileExplorerFormUIO
            Get
                Return Target.Form
            End Get
        End Property

        ''' <summary>
        ''' The flag picks the source. For example, UseBuiltInView = True loads Form.BuiltInViewId,
        ''' and False loads Form.ViewId. The flag must therefore be read before ViewId.
        ''' </summary>
        Public Overrides Sub LoadForm()

            ExplorerMode = Form.ExplorerMode
            UseBuiltInView = Form.UseBuiltInView
            If UseBuiltInView Then
                ViewId = Form.BuiltInViewId
            Else
                ViewId = Form.ViewId
            End If

        End Sub

        ''' <summary>
        ''' ViewId is not written by this method.
        ''' </summary>
        Public Overrides Sub SaveForm()

            Form.ExplorerMode = ExplorerMode
            Form.UseBuiltInView = UseBuiltInView
        End Sub

        Protected Overrides Sub SetInitializationData(data As System.Collections.Generic.Dictionary(Of String, Object))

            MyBase.SetInitializationData(data)

            ' The enum values are cast to Integer for the list items. The "explorerModes" key
            ' matches the ListEditor key on ExplorerMode.
            Dim lst As New List(Of ListItem)
            lst.Add(New ListItem("subfolders.", CInt(FileExplorerMode.Subfolders)))
            lst.Add(New ListItem("this entity only.", CInt(FileExplorerMode.This)))
            lst.Add(New ListItem("this entity and its children.", CInt(FileExplorerMode.All)))
            data.Add("explorerModes", lst)

        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean

            Return IsFormTypeOf("file.explorer") AndAlso Not IsCreateRequired()

        End Function

        ''' <summary>
        ''' Backs the Ignore condition on ViewId. It is True only when a custom view is chosen and
        ''' the folder does not still need creating.
        ''' </summary>
        Public Function ShouldDisplayCustomViewEditor() As Boolean
            Return Not UseBuiltInView AndAlso Not IsCreateRequired()
        End Function

    End Class

End Namespace
