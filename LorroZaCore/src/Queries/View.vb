Imports Sydatra.Core.Extensions
Imports Sydatra.Data

Namespace Queries
''' <summary>
''' Persisted view: a query template plus bounds and design. Bounds and design are stored as XML
''' through BoundsXML and DesignXML. Per-user working copies are handled by ViewState.
''' </summary>
Public Class View
    Inherits Sydatra.Data.Entities.ElementWithCustomId(Of View, Integer)

#Region "Constructors"

    ''' <summary>
    ''' Parameterless constructor for materialization. Transients has no initializer, so it must be
    ''' created here as well as in the public constructor.
    ''' </summary>
    Protected Sub New()

        MyBase.New()
        Transients = New HashSet(Of TransientState)

    End Sub

    Public Sub New(ByVal type As ViewType, ByVal template As QueryTemplate, ByVal name As String, Optional ByVal desc As String = Nothing, Optional ByVal isExported As Boolean? = Nothing)

        MyBase.New(name, desc)
        Transients = New HashSet(Of TransientState)
        Me.Type = type
        Me.Template = template
        If isExported.HasValue Then
            Me.IsExported = isExported.Value
        Else
            ' When isExported is not given, only Source views default to exported.
            Me.IsExported = (type = ViewType.Source)
        End If

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The View category; may be Nothing.
    ''' </summary>
    Public Overridable Property Category As String
        Get
            ' A blank or whitespace-only stored value reads as Nothing, so callers never see an
            ' empty category.
            Return If(String.IsNullOrWhiteSpace(Me._category), Nothing, Me._category)
        End Get
        Set(ByVal value As String)
            Me._category = value.TrimOrNull()
        End Set
    End Property
    Private _category As String

    ''' <summary>
    ''' Determines whether Document Type targets are specified by the Bounds.
    ''' </summary>
    Public Overridable ReadOnly Property HasDocTypeTargets As Boolean
        Get
            Return Me.Bounds.HasDocTypeTargets
        End Get
    End Property

    ''' <summary>
    ''' Determines whether Entity Type targets are specified by the Bounds.
    ''' </summary>
    Public Overridable ReadOnly Property HasEntTypeTargets As Boolean
        Get
            Return Me.Bounds.HasEntTypeTargets
        End Get
    End Property

    ''' <summary>
    '''  Determines whether a user is the owner of the View.
    ''' </summary>
    Public Overridable ReadOnly Property IsOwner As Boolean
        Get
            ' Reads the current user on every call. A view with no owner is never owned.
            Return Me.Owner IsNot Nothing AndAlso Me.Owner.Id = Security.User.GetCurrentUser.Id
        End Get
    End Property

    ''' <summary>
    ''' Determines whether the View is published to all users.
    ''' </summary>
    Public Overridable Property IsPublic As Boolean

    ''' <summary>
    ''' Determines whether the View is too complicated to edit.
    ''' </summary>
    Public Overridable Property IsShortcut As Boolean

    ''' <summary>
    ''' The owner of the View; may be Nothing.
    ''' </summary>
    Public Overridable Property Owner As Security.User
        Protected Set(ByVal value As Security.User)
            Me._owner = value
        End Set
        Get
            Return Me._owner
        End Get
    End Property
    Private _owner As Security.User

    ''' <summary>
    ''' Gets the View that this View was derived from, which may be Nothing, if this View is the source View.
    ''' </summary>
    Public Overridable Property Source As View
        Protected Set(ByVal value As View)
            Me._source = value
        End Set
        Get
            Return Me._source
        End Get
    End Property
    Private _source As View

    ''' <summary>
    ''' The Query Template that defines this View.
    ''' </summary>
    Public Overridable Property Template As QueryTemplate
        Protected Set(ByVal value As QueryTemplate)
            Me._template = value
        End Set
        Get
            Return Me._template
        End Get
    End Property
    Private _template As QueryTemplate

    ''' <summary>
    ''' Gets the View type.
    ''' </summary>
    Public Overridable Property Type As ViewType
        Protected Set(ByVal value As ViewType)
            Me._type = value
        End Set
        Get
            Return Me._type
        End Get
    End Property
    Private _type As ViewType

    ''' <summary>
    ''' Gets or sets the View bounds.
    ''' </summary>
    Public Overridable Property Bounds As ViewBounds
        Protected Set(ByVal value As ViewBounds)
            Me._bounds = value
        End Set
        Get
            Return Me._bounds
        End Get
    End Property
    ''' <summary>
    ''' The initializers keep Bounds and Design non-Nothing until XML is assigned.
    ''' </summary>
    Private _bounds As New ViewBounds

    ''' <summary>
    ''' Gets or sets the View design.
    ''' </summary>
    Public Overridable Property Design As ViewDesign
        Protected Set(ByVal value As ViewDesign)
            Me._design = value
        End Set
        Get
            Return Me._design
        End Get
    End Property
    Private _design As New ViewDesign

    Public Overridable Property FormID As Integer?
        Protected Friend Set(ByVal value As Integer?)
            Me._formID = value
        End Set
        Get
            Return Me._formID
        End Get
    End Property
    Private _formID As Integer?

#End Region

#Region "Data Properties"


    Protected Overridable Property BoundsXML As String
        Set(ByVal value As String)
            ' Nothing resets to empty bounds instead of keeping the previous value.
            If value Is Nothing Then
                Me.Bounds = New ViewBounds
            Else
                Me.Bounds = Sydatra.Core.Internals.ContractSerializer.FromXML(Of ViewBounds)(value)
            End If
        End Set
        Get
            ' Serialized on every read, so the result always reflects the current Bounds object.
            Return Sydatra.Core.Internals.ContractSerializer.ToXML(Me.Bounds, False)
        End Get
    End Property

    Protected Overridable Property DesignXML As String
        Set(ByVal value As String)
            If value Is Nothing Then
                Me.Design = New ViewDesign
            Else
                Me.Design = Sydatra.Core.Internals.ContractSerializer.FromXML(Of ViewDesign)(value)
            End If
        End Set
        Get
            Return Sydatra.Core.Internals.ContractSerializer.ToXML(Me.Design, False)
        End Get
    End Property

    Protected Overridable Property IsExported As Boolean

    Protected Overridable Property IsHidden As Boolean

    Protected Overridable Property IsInsight As Boolean

    Private Property Transients As ISet(Of TransientState)

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Copies a Source View.
    ''' </summary>
    ''' <returns></returns>
    Public Overridable Function CopySourceView() As View
        ' The copy is not persisted; the caller must persist it. Owner and Source are not carried
        ' over. Bounds and design are cloned so that edits to the copy leave this view untouched.
        If Me.Type <> ViewType.Source Then
            Throw New InvalidOperationException("Sources Views may only be created using a Source View!")
        End If
        Return New View(ViewType.Source, Me.Template, "Copy of " & Me.Name, desc:=Me.Description) With {
            .Category = Me.Category,
            .Bounds = Me.Bounds.Clone(),
            .Design = Me.Design.Clone()
        }
    End Function

    ''' <summary>
    ''' Creates a new Source View from a Source or User View.
    ''' </summary>
    ''' <param name="idProvider"></param>
    ''' <returns></returns>
    Public Overridable Function CreateSourceView(ByVal idProvider As IViewStateIdProvider, ByVal name As String, Optional ByVal desc As String = Nothing) As View
        If Me.Type <> ViewType.Source Then
            Throw New InvalidOperationException("Sources Views may only be created using a Source View!")
        End If
        ' Built from the caller's working state rather than the saved Bounds, so unsaved edits are
        ' included.
        Dim state As ViewState = Me.GetState(idProvider)
        Dim newView As New View(ViewType.Source, Me.Template, name, desc:=desc) With {
            .Bounds = state.Bounds.Clone(),
            .Design = state.Design.Clone()
        }
        newView.Persist()
        Return newView
    End Function

    ''' <summary>
    ''' Creates a new User View from a Source or User View.
    ''' </summary>
    ''' <param name="idProvider"></param>
    ''' <returns></returns>
    Public Overridable Function CreateUserView(ByVal idProvider As IViewStateIdProvider, ByVal name As String, Optional ByVal desc As String = Nothing) As View
        If Me.Type <> ViewType.Source AndAlso Me.Type <> ViewType.User Then
            Throw New InvalidOperationException("User Views may only be created using a Source or User View!")
        End If
        Dim state As ViewState = Me.GetState(idProvider)
        Dim newView As New View(ViewType.User, Me.Template, name, desc:=desc) With {
            .Source = If(Me.Source, Me),
            .Bounds = state.Bounds.Clone(),
            .Design = state.Design.Clone(),
            .Owner = Security.User.GetCurrentUser()
        }
        newView.Persist()
        Return newView
    End Function

    ''' <summary>
    ''' Deletes views linked to this view.
    ''' </summary>
    Public Overridable Sub DeleteLinkedViews()
        ' Each linked view is deleted individually.
        Dim nhQuery As NHibernate.IQuery = View.GetQuery("View.GetLinkedViewList").SetInt32("id", Me.Id)
        For Each linked As View In nhQuery.List(Of View)()
            linked.Delete()
        Next
    End Sub

    ''' <summary>
    ''' Gets the View state.
    ''' </summary>
    ''' <param name="idProvider"></param>
    ''' <returns></returns>
    Public Overridable Function GetState(ByVal idProvider As IViewStateIdProvider) As ViewState
        Return Me.GetState(idProvider.GetId(), idProvider.IsEditor)
    End Function

    ''' <summary>
    ''' Gets the View state.
    ''' </summary>
    ''' <param name="viewStateID"></param>
    ''' <returns></returns>
    Public Overridable Function GetState(ByVal viewStateID As String, ByVal isEditor As Boolean) As ViewState
        Return ViewState.Load(Me, viewStateID, isEditor)
    End Function

    ''' <summary>
    ''' Unlinks views linked to this view.
    ''' </summary>
    Public Overridable Sub UnlinkLinkedViews()
        Dim nhQuery As NHibernate.IQuery = View.GetQuery("View.GetLinkedViewList").SetInt32("id", Me.Id)
        ' Linked views keep their own bounds merged onto these before losing their source, as
        ' ViewState.LoadView merges them, so they lose neither the bounds they inherited nor
        ' their own.
        For Each linked As View In nhQuery.List(Of View)()
            linked.Bounds = Me.Bounds.Clone(linked.Bounds)
            linked.Source = Nothing
        Next
    End Sub

#End Region

#Region "External Data Methods"

    ''' <summary>
    ''' Gets the name of the type of entity that this view targets.
    ''' </summary>
    Public Overridable Function GetEntityTypeName() As String
        Dim nhQuery As NHibernate.IQuery = View.GetQuery("View.GetEntityTypeName").SetInt32("id", Me.Id)
        Return nhQuery.Result(Of String)()
    End Function

    ''' <summary>
    ''' Gets the name of the type of explorer folder that this view targets.
    ''' </summary>
    ''' <returns></returns>
    Public Overridable Function GetExplorerFolderName() As String
        Dim nhQuery As NHibernate.IQuery = View.GetQuery("View.GetExplorerFolderName").SetInt32("id", Me.Id)
        Return nhQuery.Result(Of String)()
    End Function

    Public Overridable Sub ImportBounds(ByVal xml As String)
        Me.BoundsXML = xml
    End Sub

    Public Overridable Sub ImportDesign(ByVal xml As String)
        Me.DesignXML = xml
    End Sub

    ''' <summary>
    ''' Loads a palette.
    ''' </summary>
    Public Overridable Function LoadPalette() As QueryPalette
        ' FormID takes precedence over the template and anchor.
        If Me.FormID.HasValue Then
            Return QueryPalette.Load(Me.FormID.Value)
        Else
            Return QueryPalette.Load(Me.Template.FileName, Me.Bounds.Anchor)
        End If
    End Function

#End Region

#Region "Query Methods"

    ''' <summary>
    ''' Creates a Query based on the bounds.
    ''' </summary>
    Public Overridable Function CreateQuery(ByVal pal As QueryPalette, Optional ByVal keys As Boolean = False, Optional ByVal order As Boolean = False) As Query

        ' NOTE: Palette needs to be cleaned by the caller!

        ' Create query...
        Dim result As New Query(pal, True)

        ' Clean...
        Me.Bounds.Clean(pal)
        ' Clean modifies this view's own Bounds and Design. Bounds are cleaned first because
        ' Design.Clean takes the cleaned bounds column map.
        Me.Design.Clean(pal, Me.Bounds.Columns.ToMap())

        ' Bounds condition...
        If Me.Bounds.Condition.HasActiveFilters Then
            result.Filters.Add(Me.Bounds.Condition.ToFilter(pal))
        End If

        ' Design condition...
        If Me.Design.Condition.HasActiveFilters Then
            result.Filters.Add(Me.Design.Condition.ToFilter(pal))
        End If

        ' Column Filters...
        For Each filter As ViewFilter In Me.Design.ColumnFilters
            If filter.IsActive Then result.Filters.Add(filter.ToFilter(pal))
        Next

        ' Key columns...
        If keys Then
            For Each col As QueryColumn In pal.KeyColumns
                result.Columns.Add(col)
            Next
        End If

        ' Ordering...
        If order Then
            For Each ord As ViewOrder In Me.Design.OrderBy
                result.OrderBy.Add(ord.Direction, pal(ord.Id))
            Next
        End If

        Return result

    End Function

#End Region

#Region "Static Methods"

    ''' <summary>
    ''' Creates a Source View.
    ''' </summary>
    Public Shared Function CreateSourceView(ByVal template As QueryTemplate, ByVal name As String, Optional ByVal desc As String = Nothing) As View
        ' Templates not marked creatable are rejected before anything is persisted.
        If Not template.IsCreatable Then
            Throw New NotSupportedException("The query template '" & template.FileName & "' may not be used to create new Views!")
        End If
        Dim newView As New View(ViewType.Source, template, name, desc:=desc)
        newView.Persist()
        Return newView
    End Function

    ''' <summary>
    ''' Creates a System View.
    ''' </summary>
    Public Shared Function CreateSystemView(ByVal customID As String, ByVal name As String, Optional ByVal isExported As Boolean = False) As View
        ' Template, bounds and design are copied from the view with this custom id. The model
        ' itself is left unchanged.
        Dim model As View = Sydatra.Data.Entities.ElementWithCustomId(Of View, Integer).Load(customID)
        Dim newView As New View(ViewType.System, model.Template, name) With {
            .Bounds = model.Bounds.Clone(),
            .Design = model.Design.Clone(),
            .IsExported = isExported
        }
        newView.Persist()
        Return newView
    End Function

    ''' <summary>
    ''' Lists the names of the categories which is true for any View of the specified type.
    ''' </summary>
    ''' <param name="owned">
    ''' Specifies whether to retrieve only the categories which contain views owned by the current user.
    ''' </param>
    Public Shared Function GetCategories(ByVal type As ViewType, Optional ByVal owned As Boolean = False) As IList(Of String)
        Dim nhQuery As NHibernate.IQuery
        If owned Then
            ' The owned variant also binds the current user's id. Both variants bind the view type
            ' below.
            nhQuery = View.GetQuery("View.GetCategories.Owned").SetInt32("uid", Security.User.GetCurrentUser().Id)
        Else
            nhQuery = View.GetQuery("View.GetCategories")
        End If
        Return nhQuery.SetInt32("type", CInt(type)).List(Of String)()
    End Function

    ''' <summary>
    ''' Lists the Shortcut views in the system.
    ''' </summary>
    Public Shared Function ListShortcuts() As IEnumerable(Of View)
        Return View.GetQuery("View.ListShortcuts").List(Of View)()
    End Function

    Public Shared Sub ResetViews(ByVal mask As String)
        TransientState.Purge(mask)
    End Sub

#End Region

#Region "Internal Methods"

    ''' <summary>
    ''' Copies the state's bounds and design into this view. Nothing is persisted here.
    ''' </summary>
    Protected Friend Overridable Sub Commit(ByVal state As ViewState)
        Me.Bounds = state.Bounds.Clone()
        Me.Design = state.Design.Clone()
    End Sub

    ''' <summary>
    ''' Creates the Entity Manager System View.
    ''' </summary>
    Friend Shared Function CreateManagementView() As View
        ' Built fresh from the "EntityManager" view on each call and never persisted.
        Dim model As View = Sydatra.Data.Entities.ElementWithCustomId(Of View, Integer).Load("EntityManager")
        Return New View(ViewType.Management, model.Template, model.Name) With
        {
           .Bounds = model.Bounds.Clone(),
           .Design = model.Design.Clone()
        }
    End Function

#End Region

End Class
End Namespace
