' Defines an image button whose image URL is required and whose click action is optional. The URL
' is serialized under the data member name "Image". An action with a blank ID is neither loaded
' nor reported as an error, and tag replacement applies only to the tooltip. Report and script
' references come from the action.
Imports System.Runtime.Serialization
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Security
Imports LorroZa.Services.Reporting

Namespace Common

    ''' <summary>
    ''' An image button UI element
    ''' </summary>
    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:=CanvasElement.CanvasNS)>
    Public NotInheritable Class ImageButtonElement : Inherits Element : Implements IHasReportReference, IHasScriptReferences

#Region " MEMBERS "

        ' properties
        <DataMember(Order:=1, Name:="Image")>
        Public Property ImageURL As String
        <DataMember(Order:=2, EmitDefaultValue:=False)>
        Public Property Tooltip As String
        <DataMember(Order:=3)>
        Public Property OnClick As New Action

#End Region

#Region " PROPERTIES "

        Private ReadOnly Property OnClickPrefix As String
            Get
                Return NameOf(OnClick).Humanize()
            End Get
        End Property

#End Region

#Region " LOADING "

        ''' <summary>
        ''' Loads the action only when it has an ID; otherwise the element loads without an action
        ''' and no error is added.
        ''' </summary>
        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            MyBase.LoadActual(ctx)

            ' check onclick
            If Not String.IsNullOrWhiteSpace(OnClick?.ID) Then
                OnClick.LoadActual(ctx, Me, OnClickPrefix)
            End If

            ' parse tags
            Tooltip = ctx.ReplaceTags(Tooltip, Me, NameOf(Tooltip))

        End Sub

        ''' <summary>
        ''' Checks the image first, then makes sure an action object exists before reading its ID.
        ''' </summary>
        Public Overrides Sub LoadDesign()
            MyBase.LoadDesign()

            ' check ImageURL
            If String.IsNullOrWhiteSpace(ImageURL) Then
                AddError(0, My.Resources.IMAGE_IS_REQUIRED)
            End If

            ' set OnClick defaults
            If OnClick Is Nothing Then OnClick = New Action

            ' check onclick
            If Not String.IsNullOrWhiteSpace(OnClick.ID) Then
                OnClick.LoadDesign(Me, OnClickPrefix, 1)
            End If
        End Sub

        ''' <summary>
        ''' Requires a valid image URL and a valid action object, even when the action's ID is
        ''' blank. Stops at the first failure.
        ''' </summary>
        Public Overrides Function SaveDesign() As Boolean
            Return MyBase.SaveDesign() AndAlso IsValid(ImageURL) AndAlso OnClick.IsValid(Me)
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
