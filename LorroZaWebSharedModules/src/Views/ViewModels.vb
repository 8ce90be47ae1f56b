' Lets users edit which entity types and document types a view state is anchored to.
' ViewAnchorsArbiter.Load reads the view state named by the viewStateId property into a
' ViewAnchorsUIO. It turns stored IDs into named UI objects and copies the palette's targetability
' flags. ViewAnchorsArbiter.Save turns the lists back into an AnchorInfo and saves the view state.
' The two features copy their lists between their own properties and their target, and each one
' loads only when the target allows its kind of anchor.
Option Strict On
Imports System.Web.Mvc
Imports LorroZa.Services.Themes
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Models
Imports Sydatra.Data.Entities
Imports Sydatra.Data.NHibernate


Namespace Views
#Region " Feature Sets "

    <MacroEditor(Script:="PDJS.Shared.Views.EntTypeAnchorsFeature", PrimaryValue:="EntityTypeAnchors")> _
    Public Class ViewEntTypeAnchorFeature : Inherits Feature(Of ViewAnchorsUIO)

#Region " Constructors "

        Public Sub New(ByVal parent As Web.UI.FeatureSets.TargetContext)
            MyBase.New(parent)
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' The outer list holds groups and each inner list holds the entity types of one group;
        ''' ViewAnchorsArbiter.Save turns each inner list into one AnchorTargetModel.
        ''' </summary>
        Public Property EntityTypeAnchors As New List(Of List(Of ViewEntityTypeAnchorUIO))
        Public Property ViewStateId As String

#End Region

#Region " Load / Save "

        Public Overrides Sub Load()
            MyBase.Load()
            ' Assigning a list copies only the reference, so edits to this list also show up in
            ' the target.
            EntityTypeAnchors = Target.EntityTypeAnchors
            ViewStateId = Target.ViewStateId
        End Sub

        Public Overrides Sub Save()
            MyBase.Load()

            Target.EntityTypeAnchors = EntityTypeAnchors
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            ' AllowEntTypeTargets is the flag that ViewAnchorsArbiter.Load fills from
            ' Palette.IsEntTypeTargetable, so this feature loads only for palettes that can target
            ' entity types.
            Return Target.AllowEntTypeTargets
        End Function

#End Region

    End Class

    <MacroEditor(Script:="PDJS.Shared.Views.DocTypeAnchorsFeature", PrimaryValue:="DocumentTypeAnchors")> _
    Public Class ViewDocTypeAnchorFeature : Inherits Feature(Of ViewAnchorsUIO)

#Region " Constructors "

        Public Sub New(ByVal parent As Web.UI.FeatureSets.TargetContext)
            MyBase.New(parent)
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' A flat list of document types; ViewAnchorsArbiter.Save keeps only their IDs.
        ''' </summary>
        Public Property DocumentTypeAnchors As New List(Of ViewDocumentTypeAnchorUIO)
        Public Property ViewStateId As String
        Public Property DocumentTypesViewStateId As String

#End Region

#Region " Load / Save "

        Public Overrides Sub Load()
            MyBase.Load()

            DocumentTypeAnchors = Target.DocumentTypeAnchors
            ViewStateId = Target.ViewStateId
            ' Taken from QueryUtility under the "DocTypeSelection" key rather than from the
            ' target, so it does not depend on ViewStateId.
            DocumentTypesViewStateId = QueryUtility.GetViewStateId("DocTypeSelection")
        End Sub

        Public Overrides Sub Save()
            MyBase.Load()

            Target.DocumentTypeAnchors = DocumentTypeAnchors
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            ' Works like the entity-type feature, using the flag filled from
            ' Palette.IsDocTypeTargetable.
            Return Target.AllowDocTypeTargets
        End Function

#End Region

    End Class

#End Region

#Region " Feature Set Arbiters "

    Public Class ViewAnchorsArbiter : Inherits Arbiter(Of ViewAnchorsUIO, ViewAnchorsUIO)

#Region " Fields "

        Private _viewStateModel As Models.Views.ViewStateModel
        Private _viewStateIdModel As Models.Views.ViewStateId
        Private _view As Core.Queries.View
        Private _palette As Core.Queries.QueryPalette

#End Region

#Region " Properties "

        Public ReadOnly Property ViewStateId As String
            Get
                ' Read from the arbiter's Properties under the key viewStateId; every lazy
                ' property below starts from this value.
                Return Properties.GetValue(Of String)("viewStateId")
            End Get
        End Property

        Protected ReadOnly Property View As Core.Queries.View
            Get
                ' If(a, b) evaluates b only while the field is Nothing, so the chain
                ' ViewStateIdModel, View, Palette is built once and then cached.
                _view = If(_view, ViewStateIdModel.GetView())

                Return _view
            End Get
        End Property

        Protected ReadOnly Property Palette As Core.Queries.QueryPalette
            Get
                _palette = If(_palette, View.LoadPalette())

                Return _palette
            End Get
        End Property

        Protected ReadOnly Property ViewStateIdModel As Models.Views.ViewStateId
            Get
                _viewStateIdModel = If(_viewStateIdModel, New Models.Views.ViewStateId(ViewStateId))

                Return _viewStateIdModel
            End Get
        End Property

        Protected ReadOnly Property ViewStateModel As Models.Views.ViewStateModel
            Get
                ' Built on first use by EnsureViewState, which picks its source by whether
                ' ViewStateIdModel has already been created.
                EnsureViewState()

                Return _viewStateModel
            End Get
        End Property

#End Region

#Region " Load / Save "

        Public Overrides Sub Load()
            MyBase.Load()

            InnerTarget.ViewStateId = ViewStateId

            'prepare entity type anchors
            InnerTarget.EntityTypeAnchors = GetEntityTypeAnchors()

            'prepare document type anchors
            InnerTarget.DocumentTypeAnchors = GetDocumentTypeAnchors()

            ' In this method, Palette is first used here, after both anchor lists have already
            ' loaded ViewStateModel.
            InnerTarget.AllowDocTypeTargets = Palette.IsDocTypeTargetable
            InnerTarget.AllowEntTypeTargets = Palette.IsEntTypeTargetable
        End Sub

        Public Overrides Sub Save()
            MyBase.Save()

            'prepare anchors
            Dim anchorInfo As New Models.Views.AnchorInfo
            Dim anchorTargetModel As Models.Views.AnchorTargetModel

            ' Each inner group becomes one AnchorTargetModel; for example, groups [[1, 2], [3]]
            ' give two models whose Targets are {1, 2} and {3}.
            For Each entityTypeEnumerable In InnerTarget.EntityTypeAnchors

                anchorTargetModel = New Models.Views.AnchorTargetModel

                For Each entityType In entityTypeEnumerable
                    anchorTargetModel.Targets.Add(entityType.ID)
                Next

                anchorInfo.EntityTypes.Add(anchorTargetModel)
            Next

            'set view state anchor
            For Each documentTypeAnchor In InnerTarget.DocumentTypeAnchors
                ' Document types have no grouping, so only their IDs go into one flat list.
                anchorInfo.DocumentTypes.Add(documentTypeAnchor.ID)
            Next

            ' SetAnchor must run before Save; otherwise the saved view state would lack the edited
            ' anchors.
            ViewStateModel.SetAnchor(anchorInfo)
            ViewStateModel.Save()
        End Sub

        Protected Overrides Function OnGenerate() As ViewAnchorsUIO
            ' A new object gets only ViewStateId here; everything else is left to ViewAnchorsUIO's
            ' own defaults.
            Return New ViewAnchorsUIO With {
                .ViewStateId = ViewStateId
            }
        End Function

        Protected Overrides Sub OnCreate(ByVal dto As ViewAnchorsUIO)


        End Sub

        Private Function GetDocumentTypeAnchors() As List(Of ViewDocumentTypeAnchorUIO)
            Dim anchorDocTypes As New List(Of ViewDocumentTypeAnchorUIO)
            Dim documentType As Core.Files.DocumentType = Nothing

            ' Any ID for which DocumentType.Load returns Nothing is skipped, so the result can be
            ' shorter than the stored list.
            For Each anchorId In ViewStateModel.ViewState.Bounds.Anchor.DocTypes
                documentType = Core.Files.DocumentType.Load(anchorId)

                If Not documentType Is Nothing Then
                    anchorDocTypes.Add(
                        New ViewDocumentTypeAnchorUIO With {
                            .ID = documentType.Id,
                            .Name = documentType.Name,
                            .Category = documentType.Category
                        }
                    )
                End If
            Next

            Return anchorDocTypes
        End Function

        Private Function GetEntityTypeAnchors() As List(Of List(Of ViewEntityTypeAnchorUIO))
            Dim orTargets As New List(Of List(Of ViewEntityTypeAnchorUIO))
            Dim orTarget As List(Of ViewEntityTypeAnchorUIO)

            ' Bounds.Anchor yields sets of entity type IDs; each set gets its own list, which
            ' keeps the grouping that Save writes back.
            For Each orSet In ViewStateModel.ViewState.Bounds.Anchor
                orTarget = New List(Of ViewEntityTypeAnchorUIO)

                For Each orEntity In orSet
                    ' Each ID is paired with the name of the entity type loaded for it.
                    orTarget.Add(New ViewEntityTypeAnchorUIO With {.ID = orEntity, .Name = Core.EntityType.Load(orEntity).Name})
                Next

                orTargets.Add(orTarget)
            Next

            Return orTargets
        End Function

        ''' <summary>
        ''' An existing ViewStateIdModel is reused. Otherwise a temporary ViewStateId loads the view
        ''' state and is not cached, so a later ViewStateIdModel access creates another instance.
        ''' </summary>
        Private Sub EnsureViewState()
            If _viewStateModel Is Nothing Then
                If _viewStateIdModel Is Nothing Then
                    'hydrate from view state id
                    _viewStateModel = New Models.Views.ViewStateModel(New Models.Views.ViewStateId(ViewStateId).GetViewState())
                Else
                    'hydrate from view state id model
                    _viewStateModel = New Models.Views.ViewStateModel(_viewStateIdModel)
                End If
            End If
        End Sub

#End Region

    End Class

#End Region

#Region " UI Objects "

    ''' <summary>
    ''' Entity type inside an anchor group: its integer ID plus the display name looked up at load.
    ''' </summary>
    Public Class ViewEntityTypeAnchorUIO

        Public Property ID As Integer
        Public Property Name As String

    End Class

    Public Class ViewDocumentTypeAnchorUIO

        Public Property ID As Integer
        Public Property Name As String
        Public Property Category As String

    End Class

#End Region

End Namespace
