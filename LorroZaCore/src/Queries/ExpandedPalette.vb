Option Explicit On
Option Infer Off
Option Strict On

Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Extensions
Imports NHibernate
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Files

Namespace Queries

    ''' <summary>
    ''' This is the base for palettes that copy a template's columns, filters and joins, then add
    ''' form-specific columns and joins. Their IDs are built from a prefix, the group ID and the
    ''' template ID, so repeated nodes reuse rather than duplicate them.
    ''' </summary>
    Friend MustInherit Class ExpandedPalette : Inherits QueryPalette

        '******************************************************************************
        'ExpandedPalette.Template
        '
        ' The studio / list query template that serves as the basis 
        '******************************************************************************
        Friend Property Template As QueryPalette
            Get
                ' After Release this returns Nothing.
                Return _Template
            End Get
            Private Set(value As QueryPalette)
                ' It is set only by the constructor and cleared only by Release.
                _Template = value
            End Set
        End Property
        ''' <summary>
        ''' This holds the cached template palette, which is read during expansion and must not be
        ''' changed by it.
        ''' </summary>
        Private _Template As QueryPalette

        '******************************************************************************
        'ExpandedPalette.Expander
        '
        ' Helper class used to expand query templates into form-specific queries
        '******************************************************************************
        Private Expander As ColumnExpander

        '**************************************************************************
        'ExpandedPalette New Overload
        '
        ' Creates a new palette based on the specified template
        '**************************************************************************
        Protected Sub New(ByVal template As QueryPalette)

            'Create helper class
            Me.Expander = New ColumnExpander(Me)

            'Store template path
            Me.Template = template
            ' The path is kept so the expanded palette still reports the template it came from
            ' after Release drops Template.
            Me.TemplatePath = template.TemplatePath

            'Copy base columns since they don't change
            Me.AddColumns(template.Columns)

            'Copy base filters since they don't change
            Me.AddFilters(template.Filters)

            'Copy base joins since they don't change
            Me.AddJoins(template.Joins)

        End Sub

        '**************************************************************************
        'ExpandedPalette.ExpandForm Method
        '
        ' Expand the form columns into the palette
        '**************************************************************************
        Protected Sub ExpandForm(ByVal form As ListDataForm)

            'Get the form data
            Dim mdl As XElement = Me.GetListData(form)

            'Get the form group
            Dim grp As ColumnGroup = Me.Template.Group("extension")

            'Create new join and path stacks so originals won't get polluted
            Dim joins As New List(Of String), path As New List(Of String)

            'Recurse the form xml and add the column data
            Me.ExpandColumns(mdl, grp, joins, path, String.Empty, 0, 0, "Target")

        End Sub

        '**************************************************************************
        'ExpandedPalette.ExpandGroup Method
        '**************************************************************************
        Protected Sub ExpandGroup(ByVal grp As ColumnGroup, _
                                  ByVal prefix As String, _
                                  ByVal depth As Integer, _
                                  ByVal nodeName As String, _
                          Optional ByVal nodeType As EntityType = Nothing)

            'Create new join and path stacks so original path won't get polluted 
            Me.ExpandGroup(grp, New List(Of String), New List(Of String), prefix, _
                           0, depth, nodeName, nodeType)

        End Sub

        '**************************************************************************
        'ExpandedPalette.Release Method (Overrides)
        '
        ' Allow the object to be garbage collected
        '**************************************************************************
        Protected Overrides Sub Release()
            ' The expander holds a reference back to this palette, so it is dropped together with
            ' Template.
            Me.Expander = Nothing
            ' Release sets Template to Nothing, and ExpandForm and ListDataPalette's
            ' ExpandListData and Expand read Me.Template, so Release has to run after every
            ' expansion step; ListDataPalette.Expand calls it last.
            Me.Template = Nothing
            ' The base Release runs last so this class's references are cleared first.
            MyBase.Release()
        End Sub

        '**************************************************************************
        'ExpandedPalette.ExpandGroup Method
        '**************************************************************************
        Friend Sub ExpandGroup(ByVal grp As ColumnGroup, _
                               ByVal joinIDs As List(Of String), _
                               ByVal path As List(Of String), _
                               ByVal prefix As String, _
                               ByVal category As Integer, _
                               ByVal depth As Integer, _
                               ByVal nodeName As String, _
                       Optional ByVal nodeType As EntityType = Nothing, _
                       Optional ByVal namePrefix As String = Nothing)

            ' Category flags accumulate down the tree because ExpandBasicGroup passes its
            ' already-ORed category to child groups. For example, 0 becomes 256 under a General
            ' group, and 258 if a Process group sits below it. Group types not listed here are
            ' skipped.
            Select Case grp.Type
                Case ColumnGroup.GroupType.General
                    ' The General flag is 256, and the combined value is stored on each column
                    ' created below.
                    Me.ExpandBasicGroup(grp, joinIDs, path, prefix, _
                                        category Or 256, _
                                        depth, nodeName, nodeType, namePrefix)
                ' The Process flag is 2, and it is combined with any flags inherited from parent
                ' groups.
                Case ColumnGroup.GroupType.Process
                    Me.ExpandBasicGroup(grp, joinIDs, path, prefix, category Or 2, _
                                        depth, nodeName, nodeType, namePrefix)
                ' Extension columns come from the database data model rather than from the
                ' template's column list.
                Case ColumnGroup.GroupType.Extension
                    ' Extension groups need an entity type to pick their data model; without one
                    ' they add no columns.
                    If nodeType IsNot Nothing Then
                        ' Category is passed without an extra flag for extension columns.
                        Me.ExpandExtensions(grp, joinIDs, path, prefix, category, _
                                            depth, nodeName, nodeType, namePrefix)
                    End If
            End Select

        End Sub

        '**************************************************************************
        'ExpandedPalette.ExpandBasicGroup Method
        '**************************************************************************
        Friend Sub ExpandBasicGroup(ByVal grp As ColumnGroup, _
                                    ByVal joinIDs As List(Of String), _
                                    ByVal path As List(Of String), _
                                    ByVal prefix As String, _
                                    ByVal category As Integer, _
                                    ByVal depth As Integer, _
                                    ByVal nodeName As String, _
                            Optional ByVal nodeType As EntityType = Nothing, _
                            Optional ByVal namePrefix As String = Nothing, _
                            Optional ByVal append As Boolean = True)

            'Append the group name to the path if told to
            If append Then path = Me.AddItem(path, grp.Name)

            'Expand basic columns
            For Each templateColumn As QueryColumn In grp.GetColumns(nodeType)

                'Create new ID
                Dim expandedID As String = String.Format("{0}_{1}_{2}", _
                                                         prefix, _
                                                         grp.Id, _
                                                         templateColumn.Id)

                'Get existing column and apply proper prefix
                Dim expandedColumn As QueryColumn = Me.Column(expandedID)

                'If first pass then create a new column
                If expandedColumn Is Nothing Then

                    'Add name prefix to column name 
                    Dim expandedName As String = Me.AddPrefix(namePrefix, _
                                                              templateColumn.Name)

                    'Create new column copy
                    expandedColumn = New QueryColumn(expandedID, category, depth, _
                                                     Me.IsEntTypeTargetable, _
                                                     templateColumn, _
                                                     expandedName)

                    'Set SQL
                    expandedColumn.ColumnSQL = _
                        String.Format(templateColumn.ColumnSQL, prefix)

                    ' Template SQL uses {0} for the node prefix. Any literal brace must be
                    ' doubled, and a higher placeholder such as {1} throws FormatException because
                    ' only one argument is passed.
                    expandedColumn.FilterSQL = _
                        String.Format(templateColumn.FilterSQL, prefix)

                    ' Columns are created once per expanded ID, so the SQL, joins, category and
                    ' name set on the first pass are kept. Later nodes reaching the same ID, such
                    ' as "t1_addr_city" for prefix "t1", group "addr" and column "city", only add
                    ' a source below.
                    expandedColumn.OrderBySQL = String.Format(templateColumn.OrderBySQL, prefix)

                    'Expand any joins
                    Me.ExpandJoins(grp, templateColumn, expandedColumn, prefix)

                    'Copy joins from root to expanded
                    expandedColumn.JoinIDs.AddRange(joinIDs)

                    'Add to expanded palette
                    Me.AddColumn(expandedColumn)

                End If

                'Add the source of the node
                expandedColumn.AddSource(nodeName, path)

            Next

            'Copy/expand basic groups and recurse
            For Each templateGroup As ColumnGroup In grp.GetGroups(depth, nodeType, False)

                'Expand the column
                Me.ExpandGroup(templateGroup, joinIDs, path, prefix, _
                               category, depth, nodeName, nodeType, namePrefix)

            Next

        End Sub

        '**************************************************************************
        'ExpandedPalette.AddItem Method
        '**************************************************************************
        Friend Function AddItem(ByVal list As List(Of String), _
                                ByVal item As String) As List(Of String)

            ' This returns a new list, so the caller's path is left unchanged. Sibling groups
            ' therefore never see each other's entries: ["extension"] plus "Address" gives a
            ' second list ["extension", "Address"] while the first still holds one item.
            Return New List(Of String)(list) From {item}

        End Function

        '**************************************************************************
        'ExpandedPalette.AddPrefix Method
        '**************************************************************************
        Friend Function AddPrefix(ByVal prefix As String, _
                                  ByVal name As String) As String

            ' Only Nothing leaves the name bare. An empty prefix still adds a leading space, and
            ' "Buyer" with "Phone" gives "Buyer Phone".
            Return If(prefix Is Nothing, name, prefix & " " & name)

        End Function

        '**************************************************************************
        'ExpandedPalette.ExpandJoins Method
        '**************************************************************************
        Private Sub ExpandJoins(ByVal grp As ColumnGroup, _
                                ByVal src As QueryColumn, _
                                ByVal dst As QueryColumn, _
                                ByVal prefix As String)

            'Add expanded versions to the column
            For Each templateID As String In src.JoinIDs

                'Look for root-level join with ID 
                Dim rootJoin As QueryJoin = grp.Join(templateID)

                'If no join with this id then assume its a preset
                If rootJoin Is Nothing Then
                    ' An ID not defined in the group is passed through unchanged, so it must name
                    ' a join that already exists in the palette.
                    dst.JoinIDs.Add(templateID)
                Else

                    'Otherwise need to create a copy by prefixing the 
                    'iD with the entity type id and adding it to the column
                    Dim expandedID As String = _
                        String.Format("{0}_{1}_{2}", prefix, grp.Id, templateID)

                    'Add  to column
                    dst.JoinIDs.Add(expandedID)

                    'Get the existing join
                    Dim expandedJoin As QueryJoin = Me.Join(expandedID)

                    'If not not exist then create a new one
                    If expandedJoin Is Nothing Then

                        'Add the clone to the palette with the correct prefix
                        Me.AddJoin(New QueryJoin(expandedID, rootJoin.SQL, prefix))

                    End If

                End If

            Next

        End Sub

        '**************************************************************************
        'ExpandedPalette.ExpandExtensions Method
        '**************************************************************************
        Private Sub ExpandExtensions(ByVal grp As ColumnGroup, _
                                     ByVal joinIDs As List(Of String), _
                                     ByVal path As List(Of String), _
                                     ByVal prefix As String, _
                                     ByVal category As Integer, _
                                     ByVal depth As Integer, _
                                     ByVal nodeName As String, _
                                     ByVal nodeType As EntityType, _
                                     ByVal namePrefix As String)

            ' The "sys.file" entity type draws columns from every document type's model and passes
            ' no name prefix. Every other entity type uses its own single model and keeps
            ' namePrefix.
            If "sys.file".Equals(nodeType.CustomId) Then

                'Now add the columns for each DocType, no prefix needed
                For Each docType As DocumentType In Anchor.DocTypes.GetDocTypes()

                    'Get doc type data models
                    Dim mdl As XElement = Me.GetDataModel(docType.Id, Nothing)

                    'Output the columns not prefixed
                    Me.ExpandColumns(mdl, grp, joinIDs, path, prefix, category, depth, nodeName)

                Next

            Else

                'Get the DMS extension model
                Dim mdl As XElement = Me.GetDataModel(Nothing, nodeType.Id)

                'Expand the columns into the palette, include the prefix
                Me.ExpandColumns(mdl, grp, joinIDs, path, prefix, category, depth, nodeName, namePrefix)

            End If

        End Sub

        '**************************************************************************
        'ExpandedPalette.ExpandColumns Method
        '**************************************************************************
        Private Sub ExpandColumns(ByVal model As XElement, _
                                  ByVal grp As ColumnGroup, _
                                  ByVal joinIDs As List(Of String), _
                                  ByVal path As List(Of String), _
                                  ByVal prefix As String, _
                                  ByVal category As Integer, _
                                  ByVal depth As Integer, _
                                  ByVal nodeName As String, _
                          Optional ByVal namePrefix As String = Nothing)

            'Loop through each child element
            For Each el As XElement In model.<groups>.<group>

                'Set the path
                Dim newPath As List(Of String) = Me.AddItem(path, el.@n)

                'Add each column to the palette
                For Each colEl As XElement In el.<col>

                    'Create the column from the element
                    Me.Expander.ExpandColumn(colEl, grp, joinIDs, newPath, _
                                             prefix, category, depth, nodeName, namePrefix)

                Next

            Next

        End Sub

        '**************************************************************************
        'ExpandedPalette.GetDataModel Method
        '
        'Gets the data model if it exists in cache, otherwise tries to read it 
        'from the database.
        '**************************************************************************
        Private Function GetDataModel(ByVal docTypeID As Integer?, ByVal entTypeID As Integer?) As XElement

            'Get the palette key
            Dim key As String

            'Generate palette key
            If docTypeID IsNot Nothing Then
                ' Document type wins when both IDs are given. ClearDocType finds this entry by the
                ' prefix type-name|DocumentType|id|, so the key parts must keep this order.
                key = PaletteCache.Instance.GetKey(Of ExpandedPalette)("DocumentType", docTypeID.Value)
            Else
                ' With both IDs Nothing, entTypeID.Value throws InvalidOperationException.
                ' ClearEntType evicts this entry by the prefix type-name|EntityType|id|.
                key = PaletteCache.Instance.GetKey(Of ExpandedPalette)("EntityType", entTypeID.Value)
            End If

            'Get the object from the cache
            Return _
                PaletteCache.Instance.GetObject(Of XElement)(key, Function() _
                    ExpandedPalette.QueryDataModel(docTypeID, entTypeID))

        End Function

        '**************************************************************************
        'ExpandedPalette.QueryDataModel
        '**************************************************************************
        Private Shared Function QueryDataModel(ByVal docTypeID As Integer?, _
                                               ByVal entTypeID As Integer?) As XElement

            ' The scalar function returns the model as an XML string. One of the two parameters is
            ' normally null, which selects either a document-type or an entity-type model.
            Dim sql As ISQLQuery = CurrentSession.CreateSQLQuery("SELECT [dbo].[QueryDataModel](:dt, :et)", False)
            ' A null value passed here selects the entity-type branch of the database function.
            sql.SetParameter("dt", docTypeID)
            ' A null value passed here selects the document-type branch of the database function.
            sql.SetParameter("et", entTypeID)

            'Get the XML and turn it into a document
            Dim xml As XDocument = XDocument.Parse(sql.Result(Of String)())

            'Return the root element
            Return xml.Root

        End Function

        '**************************************************************************
        'ExpandedPalette.GetListData Method
        '
        'Gets the data list if it exists in cache, otherwise tries to read it from
        'the database.
        '**************************************************************************
        Private Function GetListData(ByVal form As ListDataForm) As XElement

            'Get the extension ID
            Dim lexID As Integer = form.Extension.Id

            'Get the palette key
            Dim key As String = PaletteCache.Instance.GetKey(Of ExpandedPalette)("Extension", lexID)

            'Get the object from the cache
            Return _
                PaletteCache.Instance.GetObject(Of XElement)(key, Function() _
                    ExpandedPalette.QueryListData(lexID, form.GetFolder.Name))

        End Function

        '**************************************************************************
        'ExpandedPalette.QueryListData
        '**************************************************************************
        Private Shared Function QueryListData(ByVal extID As Integer, _
                                              ByVal name As String) As XElement

            ' The cache key in GetListData holds only the extension ID, so whichever form loads it
            ' first decides the folder name queried here; later forms of the same extension reuse
            ' that XML until Clear(lexID) evicts it.
            Dim sql As ISQLQuery = CurrentSession.CreateSQLQuery("SELECT [dbo].[QueryListData](:id, :name)", False)
            ' The ID alone decides which extension's list data is returned.
            sql.SetParameter("id", extID)
            ' This is the form folder's name taken at first load.
            sql.SetParameter("name", name)

            'Get the XML and turn it into a document
            Dim xml As XDocument = XDocument.Parse(sql.Result(Of String)())

            'Return the root element
            Return xml.Root

        End Function

    End Class 'ExpandedPalette

    ''' <summary>
    ''' Instances are made only through GetPalette, which caches one per entity type and form.
    ''' </summary>
    Friend NotInheritable Class ListDataPalette : Inherits ExpandedPalette

        '**************************************************************************
        'ListDataPalette.IsExpandable (Overrides)
        '**************************************************************************
        Public Overrides ReadOnly Property IsExpandable As Boolean
            Get
                ' This palette is always expandable because it is built from a form's extension
                ' data.
                Return True
            End Get
        End Property

        '**************************************************************************
        'ListDataPalette New Overload
        '
        ' Creates a new ListData palette from the base list query template
        '**************************************************************************
        Private Sub New(ByVal template As QueryPalette, _
                        ByVal form As ListDataForm)

            ' The base constructor has already copied the template's columns, filters and joins
            ' before Expand runs, so ID lookups in Expand also see those copies.
            MyBase.New(template)

            'Expand the form
            Me.Expand(form)

        End Sub

        '**************************************************************************
        'ListDataPalette.GetPalette Shared Method
        '
        'Uses the cache to provide a singleton instance of a default form centric 
        'query palette for use by the studio or as the basis for a specific form query.
        '**************************************************************************
        Friend Shared Function GetPalette(ByVal formID As Integer) As QueryPalette

            'Get the form from the database
            Dim form As ListDataForm = ListDataForm.Load(formID)

            'Make sure it exists
            If form Is Nothing Then
                ' A missing form throws instead of returning Nothing, so no palette is cached for
                ' an unknown ID.
                Throw New InvalidOperationException( _
                    String.Format("List Data Form ID {0} not found!", formID))
            End If

            'Get the entity type
            Dim entTypeID As Integer = form.GetEntityTypeID

            'Get the palette key
            Dim key As String = _
                PaletteCache.Instance.GetKey(Of ListDataPalette)("EntityType", entTypeID, "ListDataForm", form.Id)

            'Get the object from the cache
            Return PaletteCache.Instance.GetObject(Of ListDataPalette)(key, Function() _
                New ListDataPalette(QueryPalette.GetCachedPalette("ListData.xml"), form))

        End Function

        '**************************************************************************
        'ListDataPalette.Expand Method
        '**************************************************************************
        Private Sub Expand(ByVal form As ListDataForm)

            'Get extension
            Dim ext As Extensions.Extension = form.Extension

            'Set default form-specific from sql
            Dim lexSQL As String = String.Format(Me.Template.FromSQL.SQL, ext.Id, ext.GetTableName(False))
            ' Expand runs in a fixed order: FROM SQL, WHERE SQL, list-data columns, form columns,
            ' then Release. The template's FROM SQL takes {0} as the extension ID, such as 12, and
            ' {1} as its table name.
            Me.FromSQL = New QuerySQL(lexSQL)

            'Add the where as-is unless we need to add security
            Me.WhereSQL = Me.Template.WhereSQL

            'Expand the data columns
            Me.ExpandListData(ext)

            'Expand the form groups
            Me.ExpandForm(form)

            'Remove template reference
            Me.Release()

        End Sub

        '**************************************************************************
        'ListDataPalette.ExpandListData Method
        '**************************************************************************
        Private Sub ExpandListData(ByVal ext As Extensions.Extension)

            'Get ext group
            Dim grp As ColumnGroup = Me.Template.Group("list-data")

            'Setup initial path stack
            Dim path As New List(Of String) From {grp.Name}

            'Setup join for creating paths
            Me.AddJoin(New QueryJoin(String.Format("_ext{0}", ext.Id), String.Empty))

            'Expand basic columns
            For Each templateColumn As QueryColumn In grp.Columns

                'Get existing column
                Dim column As QueryColumn = Me.Column(templateColumn.Id)

                ' A column already in the palette under the same unprefixed ID is reused as is,
                ' and only gets another source.
                If column Is Nothing Then

                    'Create new column copy
                    column = New QueryColumn(templateColumn.Id, 0, 0, False, _
                                             templateColumn, Nothing)

                    'Set SQL w/ extension id
                    column.ColumnSQL = String.Format(templateColumn.ColumnSQL, ext.Id)
                    ' In list-data SQL, {0} is the extension ID and not a node prefix.
                    column.FilterSQL = String.Format(templateColumn.FilterSQL, ext.Id)
                    ' Literal braces in the template must be doubled here too.
                    column.OrderBySQL = String.Format(templateColumn.OrderBySQL, ext.Id)

                    'Expand the joins
                    Me.ExpandJoins(ext, grp, templateColumn, column)

                    'Add to expanded palette
                    Me.AddColumn(column)

                End If

                ' "Target" matches the node name ExpandForm uses, so list-data and form columns
                ' share one root node.
                column.AddSource("Target", path)

            Next

        End Sub

        '**************************************************************************
        'ListDataPalette.ExpandJoins Method
        '**************************************************************************
        Private Sub ExpandJoins(ByVal ext As Extensions.Extension, _
                                ByVal grp As ColumnGroup, _
                                ByVal src As QueryColumn, _
                                ByVal dst As QueryColumn)

            'Add expanded versions to the column
            For Each templateID As String In src.JoinIDs

                'Look for root-level join with ID 
                Dim rootJoin As QueryJoin = grp.Join(templateID)

                'If no join with this id then assume its a preset
                If rootJoin Is Nothing Then
                    ' A preset join ID is kept unprefixed and must already exist in the palette.
                    dst.JoinIDs.Add(templateID)
                Else

                    'Otherwise need to create a copy by prefixing the 
                    'iD with the extension id and adding it to the column
                    Dim expandedID As String = String.Format("ext{0}_{1}", ext.Id, templateID)

                    'Add  to column
                    dst.JoinIDs.Add(expandedID)

                    'Get the existing join
                    Dim expandedJoin As QueryJoin = Me.Join(expandedID)

                    'If not not exist then create a new one
                    If expandedJoin Is Nothing Then

                        'Add the clone to the palette with the correct prefix
                        Me.AddJoin(New QueryJoin(expandedID, rootJoin.SQL, ext.Id))

                    End If

                End If

            Next

        End Sub

    End Class 'ListDataPalette

End Namespace
