' Editor feature for a Report canvas component. Load copies the Report target's settings into
' editable properties, the editors declared by the attributes change them, and Save writes them
' back. ReportsViewStateId is looked up fresh on every Load and is never saved.
' SetInitializationData supplies the choices that the Scope list editor reads under the key
' "reportScope". IsGlobalScope is named by the Ignore attribute on EntityId.
Imports LorroZa.Services.Canvas.Common
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.UI.Canvas.Editors
Imports Sydatra.Client.Canvas

Namespace Common
    <ResourceAssignment(GetType(CanvasRx), "Report")>
    Public Class ReportFeature
        Inherits ComponentFeatureBase(Of Report, ReportDTO)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' The selector names ReportName and ReportsViewStateId, the two properties below that have
        ''' no editor attributes and travel with it.
        ''' </summary>
        <Order(1)> <MapErrorCodes> <ReportSelectorEditor("ReportName", "ReportsViewStateId")>
        Public Property ReportId As Int32?

        Public Property ReportName As String
        Public Property ReportsViewStateId As String

        ''' <summary>
        ''' The list key must match the "reportScope" entry added in SetInitializationData. A change
        ''' of scope does not trigger a postback.
        ''' </summary>
        <Order(2)> <OnChangePostback(False)> <ListEditor("reportScope")>
        Public Property Scope As ReportScope

        ''' <summary>
        ''' Ignore is tied to IsGlobalScope returning True, which happens only when Scope is Global.
        ''' </summary>
        <Order(3)> <Ignore("IsGlobalScope", True)> <IntegerEditor>
        Public Property EntityId As Int32?

        ''' <summary>
        ''' On the target this value is stored as CacheExpiration; Load and Save copy it straight
        ''' across despite the different name.
        ''' </summary>
        <Order(1)> <IntegerEditor()>
        Public Property CacheDuration As Int32

        <Order(1)> <ColorEditor(DefaultId:="veldemex-theme-base-1-border-color")>
        Public Property BorderColor As String

        <Order(2)> <HtmlBorderEditor()>
        Public Property BorderStyle As String

        ''' <summary>
        ''' The editor is given 1 and 50 as its bounds.
        ''' </summary>
        <Order(3)> <BorderWidthEditor(1, 50)>
        Public Property BorderWidth As Int32

        <Order(1)> <BooleanEditor()>
        Public Property ActionMenuVisible As Boolean

        <Order(2)> <BooleanEditor()>
        Public Property ActionMenuRefresh As Boolean

        <Order(3)> <BooleanEditor()>
        Public Property ActionMenuPrint As Boolean

        <Order(4)> <BooleanEditor()>
        Public Property ActionMenuOpen As Boolean

        <Order(1)> <BooleanEditor()>
        Public Property InformationBarVisible As Boolean

        <Order(2)> <BooleanEditor()>
        Public Property InformationBarRefresh As Boolean

        Public Overrides Sub Load()
            ' This id comes from QueryUtility rather than from Target, and Save does not write it
            ' back.
            ReportsViewStateId = LorroZa.Models.QueryUtility.GetViewStateId("Reports")
            ReportId = Target.ReportId
            ReportName = Target.ReportName
            Scope = Target.Scope
            EntityId = Target.EntityId
            BorderColor = Target.BorderColor
            BorderStyle = Target.BorderStyle
            BorderWidth = Target.BorderWidth
            ActionMenuVisible = Target.ActionMenuVisible
            ActionMenuRefresh = Target.ActionMenuRefresh
            ActionMenuPrint = Target.ActionMenuPrint
            ActionMenuOpen = Target.ActionMenuOpen
            InformationBarVisible = Target.InformationBarVisible
            InformationBarRefresh = Target.InformationBarRefresh
            CacheDuration = Target.CacheExpiration
        End Sub

        Public Overrides Sub Save()
            Target.ReportId = ReportId
            Target.ReportName = ReportName
            Target.Scope = Scope
            Target.EntityId = EntityId
            Target.BorderColor = BorderColor
            Target.BorderStyle = BorderStyle
            Target.BorderWidth = BorderWidth
            Target.ActionMenuVisible = ActionMenuVisible
            Target.ActionMenuRefresh = ActionMenuRefresh
            Target.ActionMenuPrint = ActionMenuPrint
            Target.ActionMenuOpen = ActionMenuOpen
            Target.InformationBarVisible = InformationBarVisible
            Target.InformationBarRefresh = InformationBarRefresh
            Target.CacheExpiration = CacheDuration
        End Sub

        ''' <summary>
        ''' The Ignore attribute on EntityId calls this by name. Entity scope gives False.
        ''' </summary>
        Public Function IsGlobalScope() As Boolean
            Return Scope = ReportScope.Global
        End Function

        Public Overrides Sub RegisterDynamics(e As RegisterDynamicsArgs(Of Report, ReportDTO))
            MyBase.RegisterDynamics(e)

            ' Adds the DTO's EntityID to the server registrations the base call has already made.
            e.RegisterServer(Function(o) o.EntityID)
        End Sub

        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
            MyBase.SetInitializationData(data)

            ' Each item pairs a display label with its ReportScope value. Dictionary.Add throws if
            ' "reportScope" is already a key, so the base call must not add that key.
            data.Add("reportScope", New List(Of LorroZa.Web.UI.FeatureSets.Editors.ListItem) From {
                New LorroZa.Web.UI.FeatureSets.Editors.ListItem("Entity", ReportScope.Entity),
                New LorroZa.Web.UI.FeatureSets.Editors.ListItem("Global", ReportScope.Global)
            })
        End Sub

    End Class

End Namespace
