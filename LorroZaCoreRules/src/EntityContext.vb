Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Alerts
Imports LorroZa.Core.Associations
Imports LorroZa.Core.DataTags
Imports LorroZa.Core.EntityFields
Imports LorroZa.Core.EntityListTypes
Imports LorroZa.Core.EntityTypes
Imports LorroZa.Core.Files
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Reports
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Workspaces

'''<inheritdoc/>
Partial Public Class EntityContext

    '''<inheritdoc/>
    Public Sub New()
        MyBase.New()
    End Sub

    '''<inheritdoc/>
    Public Sub New(ByVal parent As Context)
        MyBase.New(parent)
    End Sub

    '''<inheritdoc/>
    Public Overrides ReadOnly Property ContextType As Type
        Get
            Return GetType(EntityContext)
        End Get

    End Property

    '''<summary>
    '''Gets a value from this object
    '''</summary>
    '''<param name="name">The name of the value to get (<c>id</c>, <c>type</c>, <c>version</c>, <c>depth</c>, <c>workspace-id</c>, <c>workspace</c>, <c>category</c>, <c>status</c>, <c>icon</c>)</param>
    '''<value>The value of the field</value>
    Public Overrides ReadOnly Property Value(ByVal name As ReadOnlySpan(Of Char)) As String
        Get
            ' Every key below gives Nothing when the context has no entity, so rules can read
            ' values without a record. Keys not listed here fall through to the base context.
            Select Case name.ToString

                Case "id"
                    If Data Is Nothing Then Return Nothing

                    Return Data.Id.ToString

                Case "name"
                    If Data Is Nothing Then Return Nothing

                    Return Data.Name

                Case "depth"
                    If Data Is Nothing Then Return Nothing

                    Return Data.Depth.ToString

                Case "type"
                    If Data Is Nothing Then Return Nothing

                    Return Data.Type.Id.ToString

                Case "workspace-id"
                    If Data Is Nothing Then Return Nothing

                    Return Data.Workspace.Id.ToString

                Case "workspace"
                    If Data Is Nothing Then Return Nothing

                    Return Data.Workspace.Name

                Case "category"
                    If Data Is Nothing Then Return Nothing

                    Return Data.Category.Name

                Case "type-icon"
                    If Data Is Nothing Then Return Nothing

                    Return Data.Type.Icon

                Case "type-name"
                    If Data Is Nothing Then Return Nothing

                    Return Data.Type.Name

                ' Fallback order is the entity icon, then the type icon, then the common
                ' category icon. Only Nothing falls through, so an empty string on the entity
                ' is returned as is.
                Case "icon"
                    If Data Is Nothing Then Return Nothing

                    If Data.Icon IsNot Nothing Then Return Data.Icon
                    If Data.Type.Icon IsNot Nothing Then Return Data.Type.Icon

                    Return CategoryType.Common.Getelement("icon")

                Case "status"
                    If Data Is Nothing Then Return Nothing

                    Return Data.Status.Name

                Case "process"
                    If Data Is Nothing Then Return Nothing

                    ' Nothing when the entity has no process.
                    Return Data.Process?.Key.Name

                Case "proc-state"
                    If Data Is Nothing Then Return Nothing

                    Return Data.Process?.State.Name

                ' The stage can be Nothing as well, so every step is null-conditional and no
                ' separate check on Data is needed.
                Case "proc-stage"
                    Return Data?.Process?.Stage?.Name

                Case "proc-key-icon"
                    Return Data?.Process?.Key.Icon

                Case "proc-stage-icon"
                    Return Data?.Process?.Stage?.Icon

                Case Else
                    Return MyBase.Value(name)

            End Select
        End Get

    End Property

    '''<summary>
    '''Gets an entity where value is `start` value.
    '''</summary>
    '''<value>the entity or <c>Nothing</c> if none matches</value>
    Public ReadOnly Property Start As EntityBase
        Get
            ' The four navigation properties share this rule: no entity in context gives
            ' Nothing rather than a lookup.
            If Data Is Nothing Then Return Nothing

            Return Data.GetStart
        End Get

    End Property

    '''<summary>
    '''Gets an entity where value is `end` value.
    '''</summary>
    '''<value>the entity or <c>Nothing</c> if none matches</value>
    Public ReadOnly Property [End] As EntityBase
        Get
            If Data Is Nothing Then Return Nothing

            Return Data.GetEnd
        End Get

    End Property

    '''<summary>
    '''Gets an entity where value is `next` value.
    '''</summary>
    '''<value>the entity or <c>Nothing</c> if none matches</value>
    Public ReadOnly Property [Next] As EntityBase
        Get
            If Data Is Nothing Then Return Nothing

            Return Data.GetNext
        End Get

    End Property

    '''<summary>
    '''Gets an entity where value is `prev` value.
    '''</summary>
    '''<value>the entity or <c>Nothing</c> if none matches</value>
    Public ReadOnly Property Prev As EntityBase
        Get
            If Data Is Nothing Then Return Nothing

            Return Data.GetPrevious
        End Get

    End Property

    '''<summary>
    '''Gets an Association in context.
    '''</summary>
    '''<returns>the association or <c>Nothing</c> if reference to it failed</returns>
    Public Overridable Overloads Function GetAssociation(ByVal node As TreeNode) As Association
        ' Only "workflow" is recognised; a missing attribute or any other name gives Nothing.
        Dim name As String = node.GetString("assoc", Nothing)

        Select Case name

            Case "workflow"
                Return Association.Workflow

        End Select

        Return Nothing
    End Function

    '''<summary>
    '''Gets a Entity Type's Section in context.
    '''</summary>
    '''<returns>the section or <c>Nothing</c> if reference failed</returns>
    Public Overridable Overloads Function GetTypeSection(ByVal node As TreeNode) As EntityTypeSection
        ' Returns Nothing at this level. The member is Overridable so a derived context can
        ' resolve it, and the same holds for the other lookups here that only return Nothing.
        Return Nothing
    End Function

    '''<summary>
    '''Gets the report of the selected type.
    '''</summary>
    '''<param name="node">the node of the term </param>
    '''<returns>the report or <c>Nothing</c></returns>
    Public Overridable Overloads Function GetReportForType(ByVal node As TreeNode) As Report
        Return Nothing
    End Function

    '''<summary>
    '''Gets the file folder reference
    '''</summary>
    '''<returns>the folder</returns>
    Public Overridable Overloads Function GetFileFolder(ByVal name As String) As FileFolder
        Return Nothing
    End Function

    '''<summary>
    '''Gets a file in context
    '''</summary>
    '''<returns>the folder</returns>
    Public Overridable Overloads Function GetFile(ByVal name As String) As File
        ' Both GetFile overloads return Nothing here, so file terms yield Nothing unless a
        ' derived context overrides them.
        Return Nothing
    End Function

    '''<summary>
    '''Gets a file in context
    '''</summary>
    '''<returns>the folder</returns>
    Public Overridable Overloads Function GetFile(ByVal node As TreeNode) As File
        Return Nothing
    End Function

    '''<summary>
    '''Gets a list of parents that can be added in context
    '''</summary>
    '''<returns>all entities in (pid) or <c>Nothing</c> if not possible </returns>
    Public Overridable Overloads Function GetAllowedParents(ByVal node As TreeNode) As IEnumerable(Of EntityBase)
        ' Nothing when the node resolves to no entity or the entity has no type; otherwise the
        ' type's AllowIn list.
        Return GetEntity(node)?.Type?.AllowIn
    End Function

    '''<summary>
    '''Gets the category in context
    '''</summary>
    '''<returns>the category or <c>Nothing</c> if none</returns>
    Public Overridable Overloads Function GetEntityCategory(ByVal node As TreeNode) As EntityCategory

        ' No default is passed here, unlike the other attribute reads. Any name not matched
        ' below falls back to the parameterless overload.
        Dim name As String = node.GetString("category")

        Select Case name

            Case "file"
                Return EntityCategory.File

            Case "link"
                Return EntityCategory.Link

            Case "quote"
                Return EntityCategory.Quote

            Case "fact"
                Return EntityCategory.Fact

            Case "flow"
                Return EntityCategory.Flow

            Case "idea"
                Return EntityCategory.Idea

        End Select

        Return GetEntityCategory()
    End Function

    '''<summary>
    '''Gets the category in context
    '''</summary>
    '''<returns>the category or <c>Nothing</c> if none</returns>
    Public Overridable Overloads Function GetTagCategory(ByVal node As TreeNode) As TagCategory
        Return Nothing
    End Function


    '''<summary>
    '''Retrieves the list in context for the node
    '''</summary>
    '''<returns>the list or <c>Nothing</c> if none was found in context</returns>
    Public Overridable Overloads Function GetEntityListType(ByVal node As TreeNode) As EntityListType
        Dim name As String = node.GetString("list-src", Nothing)
        ' A missing attribute returns Nothing at once and never reaches the fallback at the
        ' end; only an unknown name does.
        If name Is Nothing Then Return Nothing

        ' Lower-casing makes the match ignore case, e.g. "History" and "history" both map to
        ' History.
        Select Case name.ToLower

            Case "activities"
                Return EntityListType.Activities

            Case "events"
                Return EntityListType.Events

            Case "history"
                Return EntityListType.History

            Case "summary"
                Return EntityListType.Summary

            ' The key "journal" maps to Changelog; there is no "changelog" key.
            Case "journal"
                Return EntityListType.Changelog

        End Select

        Return GetEntityListType()

    End Function

    '''<summary>
    '''Retrieves the type field group in context for the node
    '''</summary>
    '''<returns>the group or <c>Nothing</c> if none was found in context</returns>
    Public Overridable Overloads Function GetEntityFieldGroup(ByVal node As TreeNode) As EntityFieldGroup

        Dim name As String = node.GetString("fld-group", Nothing)
        ' As with list-src, a missing attribute gives Nothing and only an unknown name reaches
        ' the fallback; matching ignores case.
        If name Is Nothing Then Return Nothing

        Select Case name.ToLower

            Case "admin"
                Return EntityFieldGroup.AdminField

            Case "user"
                Return EntityFieldGroup.UserField

        End Select

        Return GetEntityFieldGroup()
    End Function

    '''<summary>
    '''Gets a field in context
    '''</summary>
    '''<returns>the field or Nothing if none</returns>
    Public Overridable Overloads Function GetEntityField(ByVal node As TreeNode) As EntityField
        Return Nothing
    End Function

    '''<summary>
    '''Gets the process in context
    '''</summary>
    '''<returns>the process or <c>Nothing</c> if not found</returns>
    Public Overridable Overloads Function GetProcess(ByVal node As TreeNode) As Process
        Return Nothing
    End Function

    '''<inheritdoc/>
    Protected Overrides Function GetDateTypeValue(ByVal name As ReadOnlySpan(Of Char), ByVal node As TreeNode) As Date?

        Select Case name.ToString

            Case "role-val"
                ' The date the resolved association was made; Nothing when no association is
                ' found.
                Return GetAssociationValue(node)?.AssociatedOn

        End Select

        Return MyBase.GetDateTypeValue(name, node)
    End Function

    '''<summary>
    '''Gets whether this context is a report
    '''</summary>
    '''<returns><c>True</c> when this context is a report</returns>
    Public ReadOnly Property IsReport As Boolean
        Get
            ' Always True for every EntityContext; the is-report term returns this value.
            Return True
        End Get
    End Property

End Class
