Imports LorroZa.Web.UI.Canvas.Forms
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Entities
''' <summary>
''' Represents the feature that is linked to the canvas editor on the ArtifactSheet property tab.
''' </summary>
<MacroEditor(PrimaryValue:="document", Script:="LorroZa.Web.UI.FeatureSets.Editors.Macro.CanvasEditor")>
Public Class PropertiesCanvasFeature
    Inherits Feature(Of PropertiesDialogUIO)

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

#Region " Properties "
    Private _Document As Document

    ''' <summary>Gets or sets the canvas document that is displayed in the property tab.</summary>
    Public Property Document As Document
        Get
            Return _Document
        End Get
        Set(value As Document)
            _Document = value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Performs actions when the feature is being loaded.
    ''' </summary>
    Public Overrides Sub Load()
        Me.Document = Target.Document
        ' Publishes the dialog title through the context messages; for example, type name "Lead"
        ' gives "Lead Properties".
        Context.Messages.Add(New Message(New DictionaryEntry("dialogTitle", Target.EntityTypeName & " Properties")))
    End Sub
    ''' <summary>
    ''' Performs actions when the feature is being saved.
    ''' </summary>
    Public Overrides Sub Save()
        ' Only the document is written back on save.
        Target.Document = Document
    End Sub

    Public Overrides Sub OnError(errors As IErrorCodeCollection)

        ' Base handling runs first, before the canvas error below is claimed.
        MyBase.OnError(errors)

        Dim handlerError As IErrorCode = errors.GetErrorByTag("canvas-response")

        ' Only an error tagged "canvas-response" is re-raised here; any other error gets base
        ' handling alone.
        If handlerError IsNot Nothing Then
            handlerError.Handled = True
            ' The error is re-raised as a silent validation violation that carries the same canvas
            ' response tag value.
            Dim violation As New ValidationViolation(Me, "", "ValidationErrors")

            violation.Tags.Add("silent", True)
            violation.Tags.Add("canvas-response", handlerError.Tags("canvas-response"))

            RuleViolationManager.ValidationViolations.Add(violation)
        End If

    End Sub
#End Region
End Class
End Namespace
