' Hosts the client-side view designer script for an existing view, and is skipped while the view
' still needs creating.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Models

Namespace Views
<MacroEditor(Script:="PDJS.Manage.Views.ViewDesignEditor")>
Public Class ViewDesignFeature
    Inherits Feature(Of ViewUIO)

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    Public Property ViewStateId As String

    ''' <summary>
    ''' Target.ID must hold a value here, because Value on an empty Integer? throws.
    ''' </summary>
    Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))

        ' we need to add this functionality later, after arguments get passed.
        ViewStateId = QueryUtility.GetViewStateId(Target.ID.Value, True)
    End Sub

    Public Overrides Function MeetsLoadConditions() As Boolean
        Return Not Arbiter.IsCreateRequired()
    End Function

End Class
End Namespace
