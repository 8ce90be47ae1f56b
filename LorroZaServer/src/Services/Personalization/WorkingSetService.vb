' Keeps two lists of named routes for each user: a quick-access list capped at ten, and a
' recent-items list capped at ten that is returned newest first. Each list is a WorkingSet looked
' up by the current user's Id and a fixed key. Add operations first pass the DTO through
' WorkingSetValidator, which trims name and route and rejects blanks, then load the set or create
' and persist an empty one before changing its Items. Load operations refresh each item's display
' name through WorkingSetUpdater, which reads the target kind and id out of the route and falls
' back to the stored name. Delete operations do nothing when the user has no set yet.
Imports System.Collections.Generic
Imports System.Data
Imports System.Reflection

Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Security
Imports PostSharp.Aspects
Imports Sydatra.Core.Extensions
Imports Sydatra.Data.Entities
Imports LorroZa.Services.Processes
Imports Sydatra.Logging
Imports Sydatra.Server.Services
Imports Sydatra.Services.Collections
Imports LorroZa.Core.Personalization
Imports LorroZa.Services.Personalization
Imports LorroZa.Services.Security
Imports Sydatra.Services

Namespace Services.Personalization

    ''' <summary>
    ''' Every operation resolves the caller with User.GetCurrentUser and passes its Id to
    ''' WorkingSet.Load, so each user reads and changes only their own sets.
    ''' </summary>
    Friend NotInheritable Class WorkingSetService
        Inherits ServiceHost(Of IWorkingSetService, WorkingSetService)
        Implements IWorkingSetService

        ''' <summary>
        ''' Set key for quick access; with the user Id it selects a single WorkingSet, and
        ''' QUICK_ACCESS_MAX is enforced only when a new route is added.
        ''' </summary>
        Const QUICK_ACCESS As String = "$quick$access$"
        Const QUICK_ACCESS_MAX As Integer = 10

        ''' <summary>
        ''' Set key for recent items; RECENT_ITEMS_MAX is kept by dropping the oldest entry rather
        ''' than by rejecting the add.
        ''' </summary>
        Const RECENT_ITEMS As String = "$recent$items$"
        Const RECENT_ITEMS_MAX As Integer = 10


        ''' <summary>
        ''' Validation trims src.Route before the duplicate check, so " /a " and "/a" count as the
        ''' same route. A route that is already present returns OK without changing its stored name.
        ''' The cap is checked after that, so with 10 items re-adding an existing route succeeds,
        ''' but a new 11th route throws an Application error.
        ''' </summary>
        <SessionOperation>
        Friend Function AddQuickAccess(ByVal src As WorkingSetItemDTO) As ServiceResponse Implements IWorkingSetService.AddQuickAccess

            WorkingSetValidator.Validate(src)

            Dim s = User.GetCurrentUser()
            Dim w = WorkingSet.Load(s.Id, WorkingSetService.QUICK_ACCESS)

            If w Is Nothing Then

                ' Persisted at once so the set exists before any item is added to it.
                w = New WorkingSet(s.Id, WorkingSetService.QUICK_ACCESS)
                w.Persist()

            End If

            If w.Items.Exists(src.Route) Then Return ServiceResponse.OK

            If w.Items.Count >= QUICK_ACCESS_MAX Then
                Throw New ServiceException(ServiceError.Application, "Cannot add more than {0} quick access items.", QUICK_ACCESS_MAX)
            End If

            w.Items.Add(New WorkingSetItem(src.Name, src.Route))
            Return ServiceResponse.OK

        End Function


        ''' <summary>
        ''' Routes are removed one at a time against the same loaded set. When the user has no
        ''' quick-access set, nothing is created.
        ''' </summary>
        <SessionOperation>
        Friend Function DeleteQuickAccess(ByVal routes As StringCollection) As ServiceResponse Implements IWorkingSetService.DeleteQuickAccess

            Dim s = User.GetCurrentUser()
            Dim w = WorkingSet.Load(s.Id, WorkingSetService.QUICK_ACCESS)

            If Not w Is Nothing Then

                For Each route In routes
                    w.Items.Remove(route)
                Next

            End If
            Return ServiceResponse.OK
        End Function


        ''' <summary>
        ''' Returns an empty collection when the user has no set. Otherwise the result is sorted by
        ''' the refreshed names, ordinal and ignoring case, so the order can change when a target is
        ''' renamed.
        ''' </summary>
        <SessionOperation>
        Friend Function LoadQuickAccess() As ServiceResponse(Of WorkingSetItemCollection) Implements IWorkingSetService.LoadQuickAccess

            Dim r = New WorkingSetItemCollection()
            Dim s = User.GetCurrentUser()
            Dim w = WorkingSet.Load(s.Id, WorkingSetService.QUICK_ACCESS)
            If Not w Is Nothing Then

                For Each l As WorkingSetItem In w.Items
                    ' Writes the refreshed name onto the stored item as well as into the returned
                    ' DTO.
                    l.Name = WorkingSetUpdater.GetName(l)
                    r.Add(New WorkingSetItemDTO() With {
                        .Name = l.Name,
                        .Route = l.Route
                    })
                Next

                r.Sort(Function(a, b) StringComparer.OrdinalIgnoreCase.Compare(a.Name, b.Name))

            End If

            Return New ServiceResponse(Of WorkingSetItemCollection)(r)

        End Function


        ''' <summary>
        ''' Removing the route first and then appending it moves a repeated route to the end and
        ''' takes its new name, so Items stays ordered oldest to newest.
        ''' </summary>
        <SessionOperation>
        Friend Function AddRecentItem(ByVal src As WorkingSetItemDTO) As ServiceResponse Implements IWorkingSetService.AddRecentItem

            WorkingSetValidator.Validate(src)

            Dim s = User.GetCurrentUser()
            Dim w = WorkingSet.Load(s.Id, WorkingSetService.RECENT_ITEMS)

            If w Is Nothing Then

                w = New WorkingSet(s.Id, WorkingSetService.RECENT_ITEMS)
                w.Persist()

            End If

            w.Items.Remove(src.Route)
            w.Items.Add(New WorkingSetItem(src.Name, src.Route))

            ' At most one item is over the cap after one add. For example, 10 items plus a new
            ' route gives 11, and dropping index 0 removes the oldest and leaves 10. Re-adding an
            ' existing route keeps the count unchanged.
            If w.Items.Count > RECENT_ITEMS_MAX Then
                w.Items.RemoveAt(0)
            End If

            Return ServiceResponse.OK

        End Function


        ''' <summary>
        ''' Removes one route from the recent set. If the user has no set, it returns OK without
        ''' creating one.
        ''' </summary>
        <SessionOperation>
        Friend Function DeleteRecentItem(ByVal route As String) As ServiceResponse Implements IWorkingSetService.DeleteRecentItem

            Dim s = User.GetCurrentUser()
            Dim w = WorkingSet.Load(s.Id, WorkingSetService.RECENT_ITEMS)

            If Not w Is Nothing Then
                w.Items.Remove(route)
            End If

            Return ServiceResponse.OK

        End Function


        <SessionOperation>
        Friend Function LoadRecentItems() As ServiceResponse(Of WorkingSetItemCollection) Implements IWorkingSetService.LoadRecentItems

            Dim r = New WorkingSetItemCollection()
            Dim s = User.GetCurrentUser()
            Dim w = WorkingSet.Load(s.Id, WorkingSetService.RECENT_ITEMS)
            If Not w Is Nothing Then

                For Each l As WorkingSetItem In w.Items
                    l.Name = WorkingSetUpdater.GetName(l)
                    r.Add(New WorkingSetItemDTO() With {
                        .Name = l.Name,
                        .Route = l.Route
                    })
                Next
                ' Items are stored oldest first, so reversing returns the most recent first.
                r.Reverse()

            End If

            Return New ServiceResponse(Of WorkingSetItemCollection)(r)

        End Function

    End Class

    Friend NotInheritable Class WorkingSetUpdater

        ''' <summary>
        ''' Returns a live name only for routes whose second segment is "module". The third segment
        ''' selects the target kind and the fourth is its id, and later segments are ignored. For
        ''' example, the segments ["x","module","process","42"] lead to GetProcessName("42").
        ''' </summary>
        Friend Shared Function GetName(ByVal item As WorkingSetItem) As String

            Dim segments = item.Route.Splitter("/"c).ToList()
            If segments.Count >= 4 AndAlso String.Equals(segments.Item(1), "module", StringComparison.OrdinalIgnoreCase) Then

                Dim m = segments.Item(2)
                Dim t = segments.Item(3)
                Dim n As String = Nothing

                ' Matching ignores case. For an unknown kind n stays Nothing, and a null or blank
                ' lookup result also falls back to item.Name.
                Select Case m.ToLower()
                    Case "canvas-editor" : n = WorkingSetUpdater.GetCanvasName(t)
                    Case "entity-type" : n = WorkingSetUpdater.GetEntityTypeName(t)
                    Case "process" : n = WorkingSetUpdater.GetProcessName(t)
                    Case "resources-editor" : n = WorkingSetUpdater.GetResourceName(t)
                    Case "rule-script-editor" : n = WorkingSetUpdater.GetRuleScriptName(t)
                    Case "builtin-viewer" : n = WorkingSetUpdater.GetViewName(t, "Built In")
                    Case "insights-viewer" : n = WorkingSetUpdater.GetViewName(t, "Insights")
                End Select

                If Not String.IsNullOrWhiteSpace(n) Then
                    Return n
                End If

            End If

            Return item.Name

        End Function

        ''' <summary>
        ''' The target id must parse as a Guid. A canvas tied to an entity type shows
        ''' "EntityTypeName | FolderName", and this takes priority over a document type, which shows
        ''' DocumentTypeName. If neither is set, it returns Nothing.
        ''' </summary>
        Private Shared Function GetCanvasName(ByVal targetID As String) As String

            Dim r As Guid
            If Guid.TryParse(targetID, r) Then

                Dim c = CanvasDocument.GetDesigner(r)

                If Not c Is Nothing Then

                    If c.EntityTypeID.HasValue Then
                        Return String.Format("{0} | {1}", c.EntityTypeName, c.FolderName)
                    ElseIf c.DocumentTypeID.HasValue Then
                        Return c.DocumentTypeName
                    End If

                End If

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' A non-numeric id or an entity type that does not load yields Nothing, so the caller
        ''' keeps the stored name.
        ''' </summary>
        Private Shared Function GetEntityTypeName(ByVal targetID As String) As String

            Dim r As Integer
            If Int32.TryParse(targetID, r) Then

                Dim e = EntityType.Load(r)

                If Not e Is Nothing Then
                    Return e.Name
                End If

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Uses the same integer-id rule as entity types, applied to processes.
        ''' </summary>
        Private Shared Function GetProcessName(ByVal targetID As String) As String

            Dim r As Integer
            If Int32.TryParse(targetID, r) Then

                Dim e = LorroZa.Core.Processes.Process.Load(r)

                If Not e Is Nothing Then
                    Return e.Name
                End If

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' The id must parse as a Guid. Otherwise, or when no resource is found, it returns
        ''' Nothing.
        ''' </summary>
        Private Shared Function GetResourceName(ByVal targetID As String) As String

            Dim r As Guid
            If Guid.TryParse(targetID, r) Then

                Dim p = LorroZa.Core.Resources.Resource.Load(r)

                If Not p Is Nothing Then
                    Return p.Name
                End If

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Uses the same Guid rule as resources, applied to rule scripts.
        ''' </summary>
        Private Shared Function GetRuleScriptName(ByVal targetID As String) As String

            Dim r As Guid
            If Guid.TryParse(targetID, r) Then

                Dim p = LorroZa.Core.Rules.RuleScript.Load(r)

                If Not p Is Nothing Then
                    Return p.Name
                End If

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' The id is passed to View.Load unparsed. The prefix marks the viewer, so a built-in view
        ''' named Sales shows as "Built In | Sales".
        ''' </summary>
        Private Shared Function GetViewName(ByVal targetID As String, ByVal prefix As String) As String

            Dim v = LorroZa.Core.Queries.View.Load(targetID)

            If Not v Is Nothing Then
                Return String.Format("{0} | {1}", prefix, v.Name)
            End If

            Return Nothing

        End Function

    End Class


    Friend NotInheritable Class WorkingSetValidator

        ''' <summary>
        ''' Changes the DTO in place, so callers go on to use the trimmed Name and Route.
        ''' </summary>
        Friend Shared Sub Validate(ByVal src As WorkingSetItemDTO)

            src.Name = WorkingSetValidator.ValidateName(src.Name)
            src.Route = WorkingSetValidator.ValidateRoute(src.Route)

        End Sub

        ''' <summary>
        ''' A blank name raises a Validation error, while a blank route raises an Argument error.
        ''' </summary>
        Private Shared Function ValidateName(ByVal name As String) As String

            If String.IsNullOrWhiteSpace(name) Then
                Throw New ServiceException(ServiceError.Validation, "Name is required.")
            End If

            name = name.Trim()

            Return name

        End Function

        Private Shared Function ValidateRoute(ByVal route As String) As String

            If String.IsNullOrWhiteSpace(route) Then
                Throw New ServiceException(ServiceError.Argument, "Route is required.")
            End If

            route = route.Trim()

            Return route

        End Function

    End Class

End Namespace
