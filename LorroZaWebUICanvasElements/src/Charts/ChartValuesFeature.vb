' Edits the chart's list of value fields through a script-driven macro editor. The constructor
' starts with an empty list. When Target exists, Load and Save copy the list between this feature
' and Target. Validate adds warnings when a pie chart has no value field or more than one.
Imports LorroZa.Services.Canvas.Charts
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Charts
    <MacroEditor(Script:="PDJS.Canvas.Design.Charts.ValuesEditor")>
    Public Class ChartValuesFeature
        Inherits ChartFeature

        Public Sub New(context As TargetContext)
            MyBase.New(context)
            ValueFields = New List(Of ValueFieldDTO)
        End Sub

        Private _ValueFields As List(Of ValueFieldDTO)
        <Modifiers.MapErrorCodes(1)>
        Public Property ValueFields As List(Of ValueFieldDTO)
            Get
                Return _ValueFields
            End Get
            Set(value As List(Of ValueFieldDTO))
                _ValueFields = value
            End Set
        End Property

        Public Overrides Sub Load()
            ' Without a Target, the list keeps its current contents, which are empty right after
            ' construction.
            If Target Is Nothing Then Return
            ValueFields = Target.ValueFields
        End Sub

        Public Overrides Sub Save()
            If Target Is Nothing Then Return
            Target.ValueFields = ValueFields
        End Sub

        Public Overrides Sub Validate()
            MyBase.Validate()
            ValueCountCheck()
        End Sub

        Private Sub ValueCountCheck()
            ' And does not short-circuit, so Count is read even for non-pie charts, and
            ' ValueFields must not be Nothing here.
            If IsPie And ValueFields.Count = 0 Then
                Errors.AddWarning("Pie charts must contain a value field.", Nothing)
            End If
            If IsPie And ValueFields.Count > 1 Then
                Errors.AddWarning("Pie charts must contain only one value field.", Nothing)
            End If
        End Sub
    End Class
End Namespace
