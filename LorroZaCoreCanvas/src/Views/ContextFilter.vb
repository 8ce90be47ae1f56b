' Binds a form or data-grid element to a saved query view and filters that view by the current
' entity. At design load, an assigned view that no longer exists is replaced by a new system
' "EventHistory" view, and Destroy deletes the bound view. At run time the element turns its Scope
' and an entity ID into context filters and builds a view-state ID provider from an editor flag,
' the user and the entity. The entity ID is the element's own dynamic EntityID when set, and the
' context's otherwise. ContextFilter, ContextFilterList and FilterParameterMap hold those filters
' as an ID plus named parameters.
Imports System.Runtime.Serialization

Imports Sydatra.Core.Security

Imports LorroZa.Services.Canvas

Namespace Views

    ''' <summary>
    ''' Parameters is created with each instance, so a newly constructed filter has an empty map
    ''' rather than Nothing.
    ''' </summary>
    Public NotInheritable Class ContextFilter


        Public Property ID As String

        Public Property Parameters As New FilterParameterMap


        Public Sub New()
            MyBase.New()
        End Sub

        Friend Sub New(filterId As String)
            MyBase.New()
            Me.ID = filterId
        End Sub

        ''' <summary>
        ''' The value is stored through the indexer, which sets the entry instead of throwing on an
        ''' existing key.
        ''' </summary>
        Friend Sub New(filterId As String, key As String, value As Object)
            MyBase.New()
            Me.ID = filterId
            Me.Parameters(key) = value
        End Sub

    End Class

    ''' <summary>
    ''' The Friend Add overloads build the filter from an ID, while the inherited Add(ContextFilter)
    ''' stays available.
    ''' </summary>
    Public NotInheritable Class ContextFilterList
        Inherits List(Of ContextFilter)


        Friend Overloads Sub Add(id As String)
            MyBase.Add(New ContextFilter(id))
        End Sub

        Friend Overloads Sub Add(id As String, key As String, value As Object)
            MyBase.Add(New ContextFilter(id, key, value))
        End Sub

    End Class

    ''' <summary>
    ''' Keys are compared ordinally and ignore case, so "entityId" and "EntityID" address the same
    ''' entry.
    ''' </summary>
    Public NotInheritable Class FilterParameterMap
        Inherits Dictionary(Of String, Object)


        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        ''' <summary>
        ''' Copying a dictionary whose keys differ only in case throws ArgumentException, because
        ''' this comparer treats them as duplicates.
        ''' </summary>
        Public Sub New(that As IDictionary(Of String, Object))
            MyBase.New(that, StringComparer.OrdinalIgnoreCase)
        End Sub

    End Class

    <AllowedTypes(CanvasType.Form, CanvasType.DataGrid)>
    <ElementName(GetType(ElementNames))>
    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class EventHistoryView
        Inherits Element

        <DataMember(Order:=1)>
        Public Property EntityID As Integer?

        <DataMember(Order:=2)>
        Public Property Scope As ElementContextScope

        <DataMember(Order:=3)>
        Public Property ViewID As Integer?

        ''' <summary>
        ''' Not serialized; both values are recomputed by LoadActual and by design loads.
        ''' </summary>
        Public Property ViewStateID As String

        Public Property ContextFilters As ContextFilterList

        Public Overrides ReadOnly Property IsDestroyable As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Deletes the bound view if it still exists, and clears ViewID before the base Destroy
        ''' runs.
        ''' </summary>
        Public Overrides Sub Destroy()

            If (Me.ViewID.HasValue) Then
                Dim vo As Queries.View = Queries.View.Load(Me.ViewID.Value)
                If (vo IsNot Nothing) Then vo.Delete()
                Me.ViewID = Nothing
            End If

            MyBase.Destroy()

        End Sub

        Public Overrides Sub LoadActual(ctx As ICanvasContext)

            MyBase.LoadActual(ctx)

            ' Filters and ViewStateID are set only when the view exists; in the other two cases an
            ' error is recorded and both keep their previous values.
            If Not (Me.ViewID.HasValue) Then
                MyBase.AddError("View not assigned.")
            ElseIf (Queries.View.Load(Me.ViewID.Value) Is Nothing) Then
                MyBase.AddError("View not found.")
            Else
                Me.ContextFilters = Me.GetContextFilters(ctx)
                ' Passing ctx puts the provider in run-time mode, with IsEditor False and the user
                ' taken from the context.
                Me.ViewStateID = Me.GetProvider(ctx).GetId
            End If

        End Sub

        ''' <summary>
        ''' LoadDesign and ValidateDesign share OnLoadDesign. Only LoadDesign reverts the editor's
        ''' view state.
        ''' </summary>
        Public Overrides Sub LoadDesign()
            Me.OnLoadDesign(False)
        End Sub

        ''' <summary>
        ''' Clears ViewID only; the next design load then creates a new system view through
        ''' OnLoadDesign.
        ''' </summary>
        Public Overrides Sub ResetDesign()
            Me.ViewID = Nothing
        End Sub

        ''' <summary>
        ''' Calls the base save first, then requires an existing view. It commits the view state of
        ''' the editor-mode provider, which is built without a context.
        ''' </summary>
        Public Overrides Function SaveDesign() As Boolean
            Dim view As Queries.View
            Dim vsip As Queries.IViewStateIdProvider
            Dim vstate As Queries.ViewState

            If Not MyBase.SaveDesign() Then Return False

            If Not (Me.ViewID.HasValue) Then
                MyBase.AddError("View ID is required.")
                Return False
            End If
            view = Queries.View.Load(Me.ViewID.Value)
            If (view Is Nothing) Then
                MyBase.AddError("View not found.")
                Return False
            End If

            vsip = Me.GetProvider
            vstate = view.GetState(vsip)
            vstate.Commit()

            Return True

        End Function

        Public Overrides Sub ValidateDesign()
            Me.OnLoadDesign(True)
        End Sub

        ''' <summary>
        ''' Scope is hashed as its integer value; EntityID is left to HashDynamicProperties.
        ''' </summary>
        Protected Overrides Sub HashProperties(hash As IncrementalHash)
            MyBase.HashProperties(hash)
            hash.Apply(CInt(Me.Scope))
            hash.Apply(Me.ViewID)
        End Sub

        Protected Overrides Sub HashDynamicProperties(ihash As IncrementalHash)
            MyBase.HashDynamicProperties(ihash)
            ihash.Apply(Me.EntityID)
        End Sub

        Protected Overrides Sub UpdateProperty([dynamic] As DynamicProperty, cvar As CanvasVariable)
            MyBase.UpdateProperty([dynamic], cvar)
            ' A null value leaves EntityID unchanged; CInt throws when the value cannot be
            ' converted to an Integer.
            If ([dynamic].Matches(NameOf(EntityID)) AndAlso cvar.Value IsNot Nothing) Then Me.EntityID = CInt(cvar.Value)
        End Sub

        Private Sub OnLoadDesign(validate As Boolean)
            Dim view As Queries.View = Nothing
            Dim vsip As Queries.IViewStateIdProvider

            MyBase.LoadDesign()

            If (Me.ViewID.HasValue) Then
                view = Queries.View.Load(Me.ViewID.Value)
                If (view Is Nothing) Then
                    Me.ViewID = Nothing
                End If
            End If

            If Not (Me.ViewID.HasValue) Then
                view = Queries.View.CreateSystemView("EventHistory", "Event History", True)
                ' Storing the new Id means the next load finds this view instead of creating
                ' another one.
                Me.ViewID = view.Id
            End If

            vsip = Me.GetProvider
            If Not validate Then view.GetState(vsip).Revert()
            Me.ViewStateID = vsip.GetId

        End Sub

        ''' <summary>
        ''' Always returns a list, never Nothing. It is empty when Scope is None, when no entity ID
        ''' is available, or when Scope matches no case. Example: Scope EntityAndDescendants,
        ''' EntityID Nothing and ctx.EntityID 42 give one filter "EntityAndDescendants" with
        ''' entityId = 42.
        ''' </summary>
        Private Function GetContextFilters(ctx As ICanvasContext) As ContextFilterList
            Dim eid As Integer?
            Dim retVal As ContextFilterList

            retVal = New ContextFilterList

            If (Me.Scope = ElementContextScope.None) Then Return retVal

            eid = If(Me.EntityID, ctx.EntityID)
            If Not (eid.HasValue) Then Return retVal

            Select Case Me.Scope
                Case ElementContextScope.EntityOnly
                    retVal.Add("EntityOnly", "entityId", eid.Value)
                Case ElementContextScope.DescendantsOnly
                    retVal.Add("DescendantsOnly", "entityId", eid.Value)
                Case ElementContextScope.EntityAndDescendants
                    retVal.Add("EntityAndDescendants", "entityId", eid.Value)
            End Select

            Return retVal
        End Function

        ''' <summary>
        ''' Without a context the provider is in editor mode: the current user's ID (Nothing if
        ''' there is no current user) and no entity. With a context it uses the context's user, and
        ''' an entity only when Scope is not None, using the same fallback as GetContextFilters.
        ''' </summary>
        Private Function GetProvider(Optional ctx As ICanvasContext = Nothing) As Queries.IViewStateIdProvider
            Dim isEditor As Boolean
            Dim entID As Nullable(Of Integer)
            Dim userID As Nullable(Of Integer)
            Dim vsip As Queries.ViewStateIDProvider

            isEditor = (ctx Is Nothing)
            entID = Nothing

            If (isEditor) Then
                userID = Security.User.GetCurrentUser?.Id
            Else
                userID = ctx.GetCurrentUserID()
                If (Me.Scope <> ElementContextScope.None) Then entID = If(Me.EntityID, ctx.EntityID)
            End If

            vsip = New Queries.ViewStateIDProvider With {.IsEditor = isEditor, .UserID = userID, .EntityID = entID}
            ' ViewID must have a value here, or .Value throws InvalidOperationException; the
            ' callers check it or set it first.
            vsip.ViewID = Me.ViewID.Value

            Return vsip

        End Function

    End Class

End Namespace
