' Defines a form field that lets a user pick several entities, or several users and groups,
' through a View that the field owns. At design time OnLoadDesign makes sure a loadable View
' exists and reverts the editor's view state, and SaveDesign commits that state. At run time
' LoadActual builds the context filters and a per-user view state ID, and ValidateField checks
' SelectedIDs against IsRequired and MaxItems. SetContextValue then publishes the selection under
' the trimmed ContextID. Destroy deletes the owned View so it does not outlive the field.
Imports Sydatra.Data.Entities
Imports Sydatra.Core.Security
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports LorroZa.Services
Imports LorroZa.Services.Canvas.Forms
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports LorroZa.Core.Canvas.Views
Imports Sydatra.Logging

Namespace Forms

    ''' <summary>
    ''' Represents a <see cref="BatchField"/> field. Can be added to forms designed to create or edit
    ''' an entity component.
    ''' </summary>
    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
    Public NotInheritable Class BatchField
        Inherits ContextField

        ''' <summary>
        ''' Chosen by SelectIdentities in both LoadActual and OnLoadDesign; OnLoadDesign also passes
        ''' the chosen label to CreateSystemView when it creates a new view.
        ''' </summary>
        Private Const DEFAULT_ENTITY_LABEL As String = "Entity Batch Field"
        Private Const DEFAULT_IDENTITY_LABEL As String = "User/Group Batch Field"

        ''' <summary>
        ''' Get or set the scope for which entities/users/groups are selected.
        ''' </summary>
        <DataMember(Order:=1)>
        Public Property Scope As BatchFieldScope

        ''' <summary>
        ''' Get or set the ID of the optional selected Entity (either selected in the design phase or
        ''' assigned to the current context).
        ''' </summary>
        <DataMember(Order:=2)>
        Public Property EntityID As Integer?

        ''' <summary>
        ''' Get or set the ID of the <see cref="View"/>.
        ''' </summary>
        <DataMember(Order:=3)>
        Public Property ViewID As Integer?

        ''' <summary>
        ''' Get or set the optional maximum number of items that can be selected.
        ''' </summary>
        <DataMember(Order:=4)>
        Public Property MaxItems As Integer?

        ''' <summary>
        ''' Get or set whether to select identities (users and groups) in place of entities. This
        ''' value is set by the presentation layer.
        ''' </summary>
        <DataMember(Order:=5, EmitDefaultValue:=False)>
        Public Property SelectIdentities As Boolean

        '''<summary>
        ''' Get or set the list of filters to apply to select entities/users/groups.
        '''</summary>
        Public Property ContextFilters As ContextFilterList

        '''<summary>
        ''' Get or set the list of selected entity/user/group IDs. This value is set by the
        ''' presentation layer.
        '''</summary>
        Public Property SelectedIDs As List(Of Integer)

        ''' <summary>
        ''' A view state ID returned by the <see cref="IViewStateIdProvider"/>.
        ''' </summary>
        Public Property ViewStateID As String

        ''' <summary>
        ''' Always True, marking the field as holding a resource that Destroy removes: the View
        ''' referenced by ViewID.
        ''' </summary>
        Public Overrides ReadOnly Property IsDestroyable As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Deletes the View if it still loads, then clears ViewID, and only then runs the base
        ''' Destroy.
        ''' </summary>
        Public Overrides Sub Destroy()

            If (Me.ViewID.HasValue) Then

                Dim vw As View = View.Load(Me.ViewID.Value)
                If (Not vw Is Nothing) Then
                    vw.Delete()
                End If

                ' Cleared even when View.Load returned Nothing, so a stale ID is dropped too.
                Me.ViewID = Nothing
            End If

            MyBase.Destroy()
        End Sub

        ''' <summary>
        ''' Problems are recorded through AddError rather than thrown. A blank ContextID is reported
        ''' but loading continues. A missing or unloadable View returns before ContextFilters and
        ''' ViewStateID are set, so both keep their previous values.
        ''' </summary>
        Public Overrides Sub LoadActual(ByVal ctx As ICanvasContext)

            MyBase.LoadActual(ctx)

            If (Me.SelectIdentities) Then
                Me.DefaultLabel = BatchField.DEFAULT_IDENTITY_LABEL
            Else
                Me.DefaultLabel = BatchField.DEFAULT_ENTITY_LABEL
            End If

            If (String.IsNullOrWhiteSpace(Me.ContextID)) Then
                Me.AddError(0, "Context ID is required.")
            End If

            ' Returning here matters because GetProvider reads ViewID.Value.
            If (Not Me.ViewID.HasValue) Then
                Me.AddError("View not assigned.")
                Return
            End If

            Dim vw As View = View.Load(Me.ViewID.Value)
            If (vw Is Nothing) Then
                Me.AddError("View not found.")
                Return
            End If

            Me.ContextFilters = Me.GetContextFilters(ctx)
            ' Passing ctx makes GetProvider build a non-editor provider for the context's current
            ' user rather than the signed-in editor.
            Me.ViewStateID = Me.GetProvider(ctx).GetId()
        End Sub

        Public Overrides Sub LoadDesign()
            ' False means the editor view state is reverted; ValidateDesign passes True instead.
            Me.OnLoadDesign(False)
        End Sub

        Public Overrides Sub ResetDesign()
            ' Only the reference is cleared; the View itself is not deleted, unlike in Destroy.
            ' The next design load creates a fresh system view.
            Me.ViewID = Nothing
        End Sub

        ''' <summary>
        ''' Runs the base save and the ContextID check first, then requires a loadable View. When
        ''' the ID is absent or the View no longer loads, it adds an error and returns False.
        ''' </summary>
        Public Overrides Function SaveDesign() As Boolean

            If (Not MyBase.SaveDesign()) Then
                Return False
            End If

            If (Not Me.IsValid(Me.ContextID)) Then
                Return False
            End If

            If (Not Me.ViewID.HasValue) Then

                Me.AddError(My.Resources.BATCH_VIEW_ID_REQUIRED)
                Return False
            End If

            Dim vw As View = View.Load(Me.ViewID.Value)
            If (vw Is Nothing) Then

                Me.AddError(My.Resources.BATCH_VIEW_NOT_FOUND)
                Return False
            End If

            ' Built without a context, so the provider is an editor one for User.GetCurrentUser.
            ' Commit here is the counterpart of the Revert in OnLoadDesign.
            Dim p As IViewStateIdProvider = Me.GetProvider()
            vw.GetState(p).Commit()
            Return True
        End Function

        Public Overrides Sub ValidateDesign()
            Me.OnLoadDesign(True)
        End Sub

        ''' <summary>
        ''' Nothing and an empty list are treated alike and fail only when IsRequired. With MaxItems
        ''' 3, four selected IDs throw and three pass. A Nothing selection skips the MaxItems check.
        ''' These failures throw ValidationException; False comes only from the base check.
        ''' </summary>
        Public Overrides Function ValidateField() As Boolean

            If (Not MyBase.ValidateField()) Then
                Return False
            End If

            If (Me.SelectedIDs Is Nothing OrElse Me.SelectedIDs.Count = 0) Then

                If (Me.IsRequired) Then
                    Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, Me.GetLabel())
                End If
            End If

            If (Me.MaxItems.HasValue AndAlso Not Me.SelectedIDs Is Nothing) Then

                If (Me.SelectedIDs.Count > Me.MaxItems.Value) Then
                    Throw New ValidationException(My.Resources.BATCH_TOO_MANY_ITEMS, Me.MaxItems.Value)
                End If
            End If

            Return True
        End Function

        Public Overrides Sub SetContextValue(ByVal ctx As FormContextValues)

            If (Not String.IsNullOrWhiteSpace(ContextID)) Then
                ' Stores the list itself, possibly Nothing, under the trimmed key; ContextID " ids
                ' " writes key "ids".
                ctx(Me.ContextID.Trim()) = Me.SelectedIDs
            End If
        End Sub

        ''' <summary>
        ''' Hashes the designed properties only. EntityID is hashed separately in
        ''' HashDynamicProperties because UpdateProperty can replace it from a canvas variable.
        ''' </summary>
        Protected Overrides Sub HashProperties(ByVal hash As IncrementalHash)

            MyBase.HashProperties(hash)
            hash.Apply(Me.ContextID)
            hash.Apply(Me.MaxItems)
            hash.Apply(Me.Scope)
            hash.Apply(Me.ViewID)
        End Sub

        Protected Overrides Sub HashDynamicProperties(ihash As IncrementalHash)

            MyBase.HashDynamicProperties(ihash)
            ihash.Apply(EntityID)
        End Sub

        Protected Overrides Sub UpdateProperty(ByVal [dynamic] As DynamicProperty, ByVal cvar As CanvasVariable)

            MyBase.UpdateProperty([dynamic], cvar)

            ' A Nothing variable value leaves the designed EntityID in place. CInt throws if the
            ' value cannot convert to Integer.
            If ([dynamic].Matches("EntityID") AndAlso Not cvar.Value Is Nothing) Then
                Me.EntityID = CInt(cvar.Value)
            End If
        End Sub

        ''' <summary>
        ''' Shared by LoadDesign and ValidateDesign. It sets the label, reports a blank ContextID,
        ''' and guarantees ViewID points to a loadable View. A stale ID is cleared and replaced by a
        ''' new system view: "IdentitySearch" for identities, "BatchField" otherwise. Finally it
        ''' records the editor provider's view state ID.
        ''' </summary>
        Private Sub OnLoadDesign(ByVal validate As Boolean)

            MyBase.LoadDesign()

            If (Me.SelectIdentities) Then
                Me.DefaultLabel = BatchField.DEFAULT_IDENTITY_LABEL
            Else
                Me.DefaultLabel = BatchField.DEFAULT_ENTITY_LABEL
            End If

            If (String.IsNullOrWhiteSpace(Me.ContextID)) Then
                Me.AddError(0, "Context ID is required.")
            End If

            Dim vw As View = Nothing

            If (Me.ViewID.HasValue) Then
                vw = View.Load(Me.ViewID.Value)
                If (vw Is Nothing) Then
                    ' Clearing the stale ID sends control into the creation branch below.
                    Me.ViewID = Nothing
                End If
            End If

            If (Not Me.ViewID.HasValue) Then

                If (Me.SelectIdentities) Then
                    vw = View.CreateSystemView("IdentitySearch", Me.DefaultLabel, True)

                Else
                    vw = View.CreateSystemView("BatchField", Me.DefaultLabel, True)
                End If

                ' ViewID is set before GetProvider runs, since GetProvider reads ViewID.Value.
                Me.ViewID = vw.Id
            End If

            Dim p As IViewStateIdProvider = Me.GetProvider()

            ' Only a plain design load reverts the editor view state; validation leaves it as it
            ' is.
            If (Not validate) Then
                vw.GetState(p).Revert()
            End If

            Me.ViewStateID = p.GetId()
        End Sub

        ''' <summary>
        ''' Identity selection always gets the same three fixed filters and ignores Scope. Entity
        ''' selection with Entity scope prefers EntityID over ctx.EntityID. For example, EntityID
        ''' Nothing and ctx.EntityID 42 add DescendantsOnly with entityId 42. When both IDs are
        ''' Nothing, or for any other scope, the list is empty.
        ''' </summary>
        Private Function GetContextFilters(ByVal ctx As ICanvasContext) As ContextFilterList

            Dim filters As New ContextFilterList()

            If (Me.SelectIdentities) Then

                filters.Add("ActiveOnly")
                filters.Add("ExcludeEveryone")
                filters.Add("ExcludeAllAdmins")

            ElseIf (Me.Scope = BatchFieldScope.Entity) Then

                Dim id As Integer? = If(Me.EntityID, ctx.EntityID)
                If (id.HasValue) Then
                    filters.Add("DescendantsOnly", "entityId", id.Value)
                End If
            End If

            Return filters
        End Function

        ''' <summary>
        ''' With no context, the provider is marked as editor for the signed-in user, whose Id is
        ''' Nothing when there is no user. With a context, it uses ctx.GetCurrentUserID. ViewID must
        ''' already have a value.
        ''' </summary>
        Private Function GetProvider(Optional ByVal ctx As ICanvasContext = Nothing) As IViewStateIdProvider

            Dim edit As Boolean = (ctx Is Nothing)
            Dim id As Integer? = If(edit, User.GetCurrentUser()?.Id, ctx.GetCurrentUserID())
            Dim provider = New ViewStateIDProvider() With {.IsEditor = edit, .UserID = id}
            provider.ViewID = Me.ViewID.Value
            Return provider
        End Function
    End Class
End Namespace
