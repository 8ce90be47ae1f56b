' Defines a hyperlink element with a label, an optional tooltip and a required click action.
' Design loading makes sure an action object exists and validates it. Runtime loading loads the
' action, then replaces tags in the label and tooltip. The report and script references come from
' the action.
Imports System.Runtime.Serialization
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Security
Imports LorroZa.Services.Reporting

Namespace Common

    ''' <summary>
    ''' An hyperlink UI element
    ''' </summary>
    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:=CanvasElement.CanvasNS)>
    Public NotInheritable Class HyperlinkElement : Inherits Element : Implements IHasReportReference, IHasScriptReferences

#Region " MEMBERS "

        ' properties
        <DataMember(Order:=1)>
        Public Property Label As String
        <DataMember(Order:=2, EmitDefaultValue:=False)>
        Public Property Tooltip As String
        <DataMember(Order:=3)>
        Public Property OnClick As New Action

#End Region

#Region " PROPERTIES "

        ''' <summary>
        ''' Humanized name of OnClick, used as the field name in action errors and when loading the
        ''' action.
        ''' </summary>
        Private ReadOnly Property OnClickPrefix As String
            Get
                Return NameOf(OnClick).Humanize()
            End Get
        End Property

#End Region

#Region " LOADING "

        ''' <summary>
        ''' A missing action or a blank action ID adds a required-action error rather than loading
        ''' the action. Tag replacement still runs afterwards.
        ''' </summary>
        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            MyBase.LoadActual(ctx)

            ' check onclick
            If String.IsNullOrWhiteSpace(OnClick?.ID) Then
                AddError(0, My.Resources.ACTION_IS_REQUIRED, OnClickPrefix)
            Else
                OnClick.LoadActual(ctx, Me, OnClickPrefix)
            End If

            ' parse tags
            Label = ctx.ReplaceTags(Label, Me, NameOf(Label))
            Tooltip = ctx.ReplaceTags(Tooltip, Me, NameOf(Tooltip))

        End Sub

        ''' <summary>
        ''' Creates an empty action when none was deserialized, so the ID check here and the call in
        ''' SaveDesign do not meet Nothing.
        ''' </summary>
        Public Overrides Sub LoadDesign()
            MyBase.LoadDesign()

            ' setup defaults
            If OnClick Is Nothing Then OnClick = New Action

            ' check onclick
            If String.IsNullOrWhiteSpace(OnClick.ID) Then
                AddError(0, My.Resources.ACTION_IS_REQUIRED, OnClickPrefix)
            Else
                OnClick.LoadDesign(Me, OnClickPrefix, 0)
            End If

        End Sub

        ''' <summary>
        ''' Short-circuits at the first failure: the base save, then the label, then the action.
        ''' </summary>
        Public Overrides Function SaveDesign() As Boolean
            Return MyBase.SaveDesign() AndAlso IsValid(Label) AndAlso OnClick.IsValid(Me)
        End Function

#End Region

#Region " SCRIPT REFERENCES "

        ''' <summary>
        ''' Both reference getters return Nothing when OnClick is Nothing.
        ''' </summary>
        Private Function IHasReportReference_GetReportID() As Integer? Implements IHasReportReference.GetReportID
            Return OnClick?.GetReportID()
        End Function

        Private Function IHasScriptReferences_GetScriptIDs() As IEnumerable(Of Guid) Implements IHasScriptReferences.GetScriptIDs
            Return OnClick?.GetScriptIDs()
        End Function

#End Region

    End Class

End Namespace
