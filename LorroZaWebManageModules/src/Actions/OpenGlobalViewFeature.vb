' Exposes two positional action parameters as editable properties for the OpenView resource of
' CanvasRx: a required view id string and a new-window flag. Load reads parameters 0 and 1 into
' the properties, and Save writes them back at the same indexes, so both methods must keep one
' index mapping.
Imports Microsoft.VisualBasic
Imports System
Imports LorroZa.Web.Manage
Imports LorroZa.Web.Plugins.Actions
Imports LorroZa.Web.Plugins.GlobalViews
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Actions
    <ResourceAssignment(GetType(CanvasRx), "OpenView")>
    Public Class OpenGlobalViewFeature
        Inherits ActionFeature(Of OpenGlobalViewAction)

#Region " Public Properties "
        ''' <summary>
        ''' The Order values place the view id first and the new-window flag second in the editor.
        ''' </summary>
        <Order(1), Required, StringEditor()>
        Public Property ViewId As String
        <Order(2), BooleanEditor()>
        Public Property OpenInNewWindow As Boolean
#End Region 

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)

        End Sub

        Public Overrides Sub Load()
            ViewId = GetParameterValue(Of String)(0)
            OpenInNewWindow = GetParameterValue(Of Boolean)(1)
        End Sub

        Public Overrides Sub Save()
            SetParameterValue(0, ViewId)
            SetParameterValue(1, OpenInNewWindow)
        End Sub

    End Class

End Namespace
