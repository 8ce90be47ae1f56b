' Defines the editable "general" feature of a personal view and the arbiter that loads and commits
' the view through the personal view service. In Load the feature copies name, category,
' description and visibility from its target, and in Save it copies them back. Each of these
' fields is locked according to IsOwnedByCurrentUser. The arbiter reads an "isSaveAs" property in
' both OnLoad and OnCommit. When it is set, the loaded view is presented as a private copy, and
' committing creates a new view instead of updating the existing one.
Imports LorroZa.Web.Hub.Modules.Views
Imports Sydatra.Services
Imports LorroZa.Services.Views
Imports LorroZa.Services.Views.Personal
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.Resources

Namespace Views
    <ResourceAssignment(GetType(Features), NameOf(Features.ViewPersonal))>
    Public Class ViewGeneralFeature
        Inherits Feature(Of PersonalViewUIO)

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        <Order(1), Required, Lock(NameOf(IsOwnedByCurrentUser), True), StringEditor(Max:=255)>
        Public Property Name As String

        <Lock(NameOf(IsOwnedByCurrentUser), True), StringEditor(Max:=100), Order(2)>
        Public Property Category As String

        <Lock(NameOf(IsOwnedByCurrentUser), True), TextAreaEditor(Max:=1000), Order(3)>
        Public Property Description As String

        <Lock(NameOf(IsOwnedByCurrentUser), True), BooleanEditor, Order(4)>
        Public Property IsPublic As Boolean

        Public Overrides Sub Load()
            With Target
                Me.Description = .Description
                Me.Name = .Name
                Me.Category = .Category
                Me.IsPublic = .IsPublic
            End With
        End Sub

        Public Overrides Sub Save()
            With Target
                .Description = Me.Description
                .Name = Me.Name
                .Category = Me.Category
                .IsPublic = Me.IsPublic
            End With
        End Sub

        ''' <summary>
        ''' Returns True only when this is not a save-as, no creation is required, and the target is
        ''' not owned by the current user; the Lock attributes above refer to it by name with the
        ''' value True.
        ''' </summary>
        Public Function IsOwnedByCurrentUser() As Boolean
            ' The arbiter may leave "isSaveAs" unset. Nothing is treated as False.
            If Me.Arbiter.Properties.GetValue(Of Boolean?)("isSaveAs").GetValueOrDefault() Then
                Return False
            Else
                Return If(IsCreateRequired(), False, Not Target.IsOwner)
            End If
        End Function

    End Class

    Public Class PersonalViewArbiter
        Inherits Arbiter(Of PersonalViewDTO, PersonalViewUIO)
        ''' <summary>
        ''' Each arbiter instance builds its own service clients when it is constructed.
        ''' </summary>
        Private _viewService As IViewService = New ViewServiceClient
        Private _personalViewService As IPersonalViewService = New PersonalViewServiceClient

        Private ReadOnly Property IsSaveAs As Boolean?
            Get
                Return Properties.GetValue(Of Boolean?)("isSaveAs")
            End Get
        End Property

        Protected Overrides Function OnLoad() As PersonalViewDTO
            Dim response = _personalViewService.Load(CStr(ID.Value))
            If response.HasError Then
                Errors.AddError(response.Error)
            Else
                ' A Nothing isSaveAs counts as False here. Example: a view named "Budget" loads as
                ' "Copy of Budget" with IsPublic set to False, so the copy starts private.
                If IsSaveAs Then
                    response.Data.Name = $"Copy of {response.Data.Name}"
                    response.Data.IsPublic = False
                End If
            End If

            Return response.Data
        End Function

        Protected Overrides Sub OnCommit(dto As PersonalViewDTO)
            If IsSaveAs Then
                CreateView(dto)
            Else
                UpdateView(dto)
            End If
        End Sub

        Private Sub CreateView(dto As PersonalViewDTO)
            Dim response = _personalViewService.SaveAs(dto)
            If response.HasError Then
                Errors.AddError(response.Error)
                Return
            End If

            ' On success the new view's id from the service is stored on the inner target; on
            ' error the early return leaves ViewId unchanged.
            InnerTarget.ViewId = response.Data.Value
        End Sub

        Private Sub UpdateView(dto As PersonalViewDTO)
            Dim response = _personalViewService.Save(dto)
            If response.HasError Then
                Errors.AddError(response.Error)
            End If
        End Sub

    End Class
End Namespace
