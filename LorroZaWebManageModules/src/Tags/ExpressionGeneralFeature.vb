' Exposes an expression's name, description and text for editing, with client behaviour named by
' the MacroEditor script. Load copies the three fields from Target and Save copies them back.
' GetResultData returns the target's ID under "id", and IsNewExpression reports whether the
' arbiter still has to create the target.
Imports LorroZa.Client
Imports LorroZa.Web.UI.FeatureSets

Namespace Tags
<MacroEditor(Script:="PDJS.Manage.Tags.ExpressionGeneralFeature")>
Public Class ExpressionGeneralFeature
    Inherits Feature(Of ExpressionUIO)

#Region "Interface"

    ''' <summary>
    ''' MapErrorCodes ties error codes 1, 2 and 3 to Name, Description and Text respectively.
    ''' </summary>
    <Editors.Modifiers.MapErrorCodes(1)>
    Public Property Name As String

    <Editors.Modifiers.MapErrorCodes(2)>
    Public Property Description As String

    <Editors.Modifiers.MapErrorCodes(3)>
    Public Property Text As String

#End Region

    Public Sub New(parent As Web.UI.FeatureSets.TargetContext)
        MyBase.New(parent)
    End Sub

    Public Overrides Function GetResultData() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"id", Target.ID}}
    End Function

    Public Overrides Sub Load()

        With Target
            Description = .Description
            Name = .Name
            Text = .Text
        End With

    End Sub

    Public Overrides Sub Save()

        With Target
            .Description = Description
            .Name = Name
            .Text = Text
        End With

    End Sub

    Public Function IsNewExpression() As Boolean
        Return Arbiter.IsCreateRequired()
    End Function

    ''' <summary>
    ''' Nothing gives "". A non-null format is passed to Date.ToString; otherwise the default
    ''' culture-dependent form is used.
    ''' </summary>
    Public Function DateToString(ByVal value As Date?, Optional format As String = Nothing) As String
        Dim r As String = ""

        If value.HasValue Then
            If Not format Is Nothing Then
                r = value.Value.ToString(format)
            Else
                r = value.Value.ToString()
            End If
        End If

        Return r
    End Function

End Class
End Namespace
