' Rule-language terms that read and write single typed columns on the entity held by an
' EntityContext, plus read-only and id terms that follow an entity-reference column to the entity
' it points to. Each term class pairs with a nested factory that registers a rule keyword and
' accepts optional "id" and "depth" string subterms. The constructor fixes, once, how the column
' is identified and whether the old value is read. Each evaluation then resolves the column, asks
' the context for a DAL bound to that column and reads or writes through it. A missing DAL or a
' null stored value yields Nothing instead of an error.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Rules.Internals

Namespace Library

    ''' <summary>
    ''' Boolean term over an extension column; the classes that follow repeat its constructor and
    ''' resolve-column, get-DAL, read/write sequence and differ only in column type, conversion and
    ''' keyword.
    ''' </summary>
    Friend NotInheritable Class BooleanColumnTerm
        Inherits BooleanTerm

        ''' <summary>
        ''' Registers the "ext-bool" keyword with "id" and "depth" as string subterms and sets
        ''' OnlyLocalTerms; Create builds one term per parsed tree node.
        ''' </summary>
        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-bool", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New BooleanColumnTerm(node)
            End Function
        End Class

        ''' <summary>
        ''' Literal column id, filled only when the node has no "id" subterm; otherwise it stays
        ''' Nothing and IDTerm identifies the column.
        ''' </summary>
        Private ReadOnly ID As String
        ''' <summary>
        ''' Optional subterm that yields the column id at evaluation time, so one rule can address
        ''' different columns in different contexts.
        ''' </summary>
        Private ReadOnly IDTerm As Term
        ''' <summary>
        ''' Fixed per node at construction; when set, reads return the column's old value instead of
        ''' the current one, and writes ignore it.
        ''' </summary>
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' Subterm and literal id exclude each other: a present "id" subterm wins and GetID is
            ' never called.
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of BooleanColumn)()
            End If
            OldValue = node.UseOldValue()
        End Sub

        ''' <summary>
        ''' Writes the Boolean value of the right-hand term into the column; the column and DAL are
        ''' resolved again on every call, never cached on the term.
        ''' </summary>
        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            ' DirectCast throws InvalidCastException if the term runs under any context that is
            ' not an EntityContext.
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            ' With no DAL the assignment is silently dropped, and the right-hand term is not even
            ' evaluated because GetBoolean comes after this check.
            If dal Is Nothing Then Return
            Dim newValue = that.GetBoolean(ctx)
            ' A null result clears the column by storing Nothing instead of defaulting to False.
            If newValue.HasValue Then
                dal.SetObject(col, newValue.Value)
            Else
                dal.SetObject(col, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Reads the column through the same resolution path as AssignTo, so a read and a write in
        ''' one context address the same column.
        ''' </summary>
        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            ' OldValue chooses between the current and the old stored value; the write path has no
            ' equivalent switch.
            Dim obj = dal.GetObject(col, OldValue)
            If obj Is Nothing Then Return Nothing
            ' CBool applies VB conversion rules, so a stored number or a "True"/"False" string
            ' also converts, and unconvertible content throws.
            Return CBool(obj)
        End Function
    End Class

    ''' <summary>
    ''' Date counterpart of BooleanColumnTerm, registered as "ext-date" and resolving its id as a
    ''' DateTimeColumn.
    ''' </summary>
    Friend NotInheritable Class DateTimeColumnTerm
        Inherits DateTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-date", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DateTimeColumnTerm(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of DateTimeColumn)()
            End If
            OldValue = node.UseOldValue()
        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return
            ' A null date clears the column; there is no fallback to a default date.
            Dim newValue = that.GetDate(ctx)
            If newValue.HasValue Then
                dal.SetObject(col, newValue.Value)
            Else
                dal.SetObject(col, Nothing)
            End If
        End Sub

        Protected Overrides Function GetDateValue(ctx As Context) As Date?
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim obj = dal.GetObject(col, OldValue)
            If obj Is Nothing Then Return Nothing
            ' CDate also accepts a date string in the current culture, so the stored object need
            ' not already be a Date.
            Return CDate(obj)
        End Function
    End Class

    ''' <summary>
    ''' Decimal counterpart, registered as "ext-decimal"; the write stores the Decimal as is.
    ''' </summary>
    Friend NotInheritable Class DecimalColumnTerm
        Inherits DecimalTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-decimal", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DecimalColumnTerm(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of DecimalColumn)()
            End If
            OldValue = node.UseOldValue()
        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return
            Dim newValue = that.GetDecimal(ctx)
            If newValue.HasValue Then
                dal.SetObject(col, newValue.Value)
            Else
                dal.SetObject(col, Nothing)
            End If
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim obj = dal.GetObject(col, OldValue)
            If obj Is Nothing Then Return Nothing
            ' CDec converts other numeric or string content; a non-numeric string throws instead
            ' of returning Nothing.
            Return CDec(obj)
        End Function
    End Class

    ''' <summary>
    ''' Integer counterpart for Int32 columns, registered as "ext-int".
    ''' </summary>
    Friend NotInheritable Class Int32ColumnTerm
        Inherits IntegerTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-int", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New Int32ColumnTerm(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of Int32Column)()
            End If
            OldValue = node.UseOldValue()
        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return
            ' GetInteger is only called after a DAL exists, so a missing DAL leaves the right-hand
            ' term unevaluated.
            Dim newValue = that.GetInteger(ctx)
            If newValue.HasValue Then
                dal.SetObject(col, newValue.Value)
            Else
                dal.SetObject(col, Nothing)
            End If
        End Sub

        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim obj = dal.GetObject(col, OldValue)
            If obj Is Nothing Then Return Nothing
            ' CInt rounds half to even, so a stored 2.5 reads as 2 and 3.5 as 4; a value outside
            ' the Int32 range throws OverflowException.
            Return CInt(obj)
        End Function
    End Class

    ''' <summary>
    ''' Long counterpart for Int64 columns, registered as "ext-long".
    ''' </summary>
    Friend NotInheritable Class Int64ColumnTerm
        Inherits LongTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-long", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New Int64ColumnTerm(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of Int64Column)()
            End If
            OldValue = node.UseOldValue()
        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return
            Dim newValue = that.GetLong(ctx)
            If newValue.HasValue Then
                dal.SetObject(col, newValue.Value)
            Else
                dal.SetObject(col, Nothing)
            End If
        End Sub

        Protected Overrides Function GetLongValue(ctx As Context) As Long?
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim obj = dal.GetObject(col, OldValue)
            If obj Is Nothing Then Return Nothing
            ' CType to Long uses the same VB conversion as CInt, including banker's rounding of
            ' fractional values and an overflow exception outside the Int64 range.
            Return CType(obj, Long)
        End Function
    End Class

    ''' <summary>
    ''' String counterpart, registered as "ext-string"; unlike the others it treats blank text as no
    ''' value.
    ''' </summary>
    Friend NotInheritable Class StringColumnTerm
        Inherits StringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-string", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New StringColumnTerm(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of StringColumn)()
            End If
            OldValue = node.UseOldValue()
        End Sub

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return
            Dim newValue As String = that.GetString(ctx)
            ' Empty or whitespace-only text is stored as Nothing, so assigning "   " and reading
            ' it back gives Nothing, not the spaces; non-blank text is stored untrimmed.
            If Not String.IsNullOrWhiteSpace(newValue) Then
                dal.SetObject(col, newValue)
            Else
                dal.SetObject(col, Nothing)
            End If
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim obj = dal.GetObject(col, OldValue)
            If obj Is Nothing Then Return Nothing
            ' CStr turns a non-string stored value into its string form instead of failing.
            Return CStr(obj)
        End Function
    End Class

    ''' <summary>
    ''' Read-only string term that follows an entity-reference column to the referenced entity and
    ''' returns a string built from the node's "url" value and that entity's id.
    ''' </summary>
    Friend NotInheritable Class EntityRefDataTerm
        Inherits StringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ent-data", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityRefDataTerm(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean
        ''' <summary>
        ''' Template text read from the node once at construction and reused on every evaluation.
        ''' </summary>
        Private ReadOnly URL As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of EntityColumn)()
            End If
            OldValue = node.UseOldValue()
            URL = node.GetString("url")
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            ' Entity-reference terms resolve through LoadEntityColumn, not LoadExtensionColumn,
            ' and take their literal id as an EntityColumn.
            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            ' The column holds the referenced entity's integer id, not the entity itself; null
            ' means no reference.
            Dim obj = dal.GetObject(col, OldValue)
            If obj Is Nothing Then Return Nothing
            ' CType fails if the stored object cannot be converted to Integer, so the column must
            ' hold a numeric id.
            Dim intID = CType(obj, Integer)
            Dim ent = etx.GetEntity(intID)
            ' A stored id that no longer resolves to an entity gives Nothing, the same as an empty
            ' column.
            If ent Is Nothing Then Return Nothing
            ' The URL passes through the context's tag replacement together with the resolved
            ' entity's id; the id comes from the loaded entity rather than the raw column value.
            Return etx.ReplaceTag(Node, URL, ent.Id, 0)
        End Function
    End Class

    ''' <summary>
    ''' Read-only term, "ext-ent-desc", returning the Description of the referenced entity; with no
    ''' AssignTo override, assignment falls to StringTerm.
    ''' </summary>
    Friend NotInheritable Class EntityRefDescTerm
        Inherits StringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ent-desc", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityRefDescTerm(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of EntityColumn)()
            End If
            OldValue = node.UseOldValue()
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim obj = dal.GetObject(col, OldValue)
            If obj Is Nothing Then Return Nothing
            Dim intID = CType(obj, Integer)
            Dim ent = etx.GetEntity(intID)
            If ent Is Nothing Then Return Nothing
            ' Description is returned as the entity supplies it, with no blank-to-Nothing handling
            ' like the string column term's.
            Return ent.Description
        End Function
    End Class

    ''' <summary>
    ''' Integer term over an entity-reference column, "ext-ent-id", and the only entity-reference
    ''' term here that overrides AssignTo.
    ''' </summary>
    Friend NotInheritable Class EntityRefIdTerm
        Inherits IntegerTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ent-id", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityRefIdTerm(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of EntityColumn)()
            End If
            OldValue = node.UseOldValue()
        End Sub

        ''' <summary>
        ''' Writes an entity reference from an integer id, checking it against the context before
        ''' storing it.
        ''' </summary>
        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return
            Dim newID = that.GetInteger(ctx)
            ' A null id clears the reference.
            If Not newID.HasValue Then
                dal.SetObject(col, Nothing)
            Else
                ' Only ids that GetEntity resolves are stored; an unknown id clears the column.
                ' For example, assigning 42 with no entity 42 stores Nothing, not 42.
                Dim ent = etx.GetEntity(newID.Value)
                If ent IsNot Nothing Then
                    ' The id written is the one from the loaded entity, which keeps the column
                    ' tied to what GetEntity returned.
                    dal.SetObject(col, ent.Id)
                Else
                    dal.SetObject(col, Nothing)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reads the stored id without calling GetEntity, so a reference to an entity that no
        ''' longer exists still returns its number, unlike the name, description and type terms,
        ''' which return Nothing there.
        ''' </summary>
        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim obj = dal.GetObject(col, OldValue)
            If obj Is Nothing Then Return Nothing
            ' Same CType conversion as the other entity terms; a fractional stored value is
            ' rounded by VB rules.
            Return CType(obj, Integer)
        End Function
    End Class

    ''' <summary>
    ''' Read-only term, "ext-ent-name", returning the Name of the referenced entity.
    ''' </summary>
    Friend NotInheritable Class EntityRefNameTerm
        Inherits StringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ent-name", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityRefNameTerm(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of EntityColumn)()
            End If
            OldValue = node.UseOldValue()
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim obj = dal.GetObject(col, OldValue)
            If obj Is Nothing Then Return Nothing
            Dim intID = CType(obj, Integer)
            Dim ent = etx.GetEntity(intID)
            If ent Is Nothing Then Return Nothing
            ' Name comes from the entity that GetEntity loads, so it reflects that entity and not
            ' anything stored in the column.
            Return ent.Name
        End Function
    End Class

    ''' <summary>
    ''' Read-only term, "ext-ent-type-name", returning the Name of the referenced entity's Type.
    ''' </summary>
    Friend NotInheritable Class EntityRefTypeNameTerm
        Inherits StringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ent-type-name", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityRefTypeNameTerm(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of EntityColumn)()
            End If
            OldValue = node.UseOldValue()
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim obj = dal.GetObject(col, OldValue)
            If obj Is Nothing Then Return Nothing
            Dim intID = CType(obj, Integer)
            Dim ent = etx.GetEntity(intID)
            If ent Is Nothing Then Return Nothing
            ' Reaches through ent.Type, so the entity's Type must be set for this to succeed.
            Return ent.Type.Name
        End Function
    End Class

    ''' <summary>
    ''' Read-only term, "ext-ent-type", returning the referenced entity's type by its CustomId
    ''' rather than by its Name.
    ''' </summary>
    Friend NotInheritable Class EntityRefTypeTerm
        Inherits StringTerm

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ext-ent-type", 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("depth")

                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New EntityRefTypeTerm(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly OldValue As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then
                ID = node.GetID(Of EntityColumn)()
            End If
            OldValue = node.UseOldValue()
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim etx = DirectCast(ctx, EntityContext)
            Dim col = etx.LoadEntityColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)
            If dal Is Nothing Then Return Nothing
            Dim obj = dal.GetObject(col, OldValue)
            If obj Is Nothing Then Return Nothing
            Dim intID = CType(obj, Integer)
            Dim ent = etx.GetEntity(intID)
            If ent Is Nothing Then Return Nothing
            ' The result is the Type's CustomId, not its Name; use EntityRefTypeNameTerm when the
            ' name is wanted.
            Return ent.Type.CustomId
        End Function
    End Class

End Namespace
