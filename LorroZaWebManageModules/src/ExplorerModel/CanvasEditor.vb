' Configures a client micro editor for one canvas type. The constructor stores the type, and three
' string properties default to camel-case property names such as "documentTypeId". The two layout
' flags default to False.
Imports Sydatra.Client.Extensions
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.FeatureSets

Namespace ExplorerModel
    Public Class CanvasEditor
        Inherits MicroEditor

        Public Sub New(type As CanvasType)
            MyBase.New()
            CanvasType = type
        End Sub

        Public Property CanvasType As CanvasType = Nothing
        Public Property DocumentTypeIdProp As String = "documentTypeId"
        Public Property EntityTypeIdProp As String = "entityTypeId"
        Public Property ExtensionIdProp As String = "extensionId"
        Public Property IsFileBased As Boolean = False
        Public Property IsListBased As Boolean = False
    End Class
End Namespace
