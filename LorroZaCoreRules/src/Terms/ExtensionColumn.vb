' Lets rules read and write boolean, date and decimal extension columns. All three term classes
' follow one pattern. When built, each keeps either a literal column id or an "id" sub-term. At
' evaluation, the context resolves the column and the data object holding its value, and reads
' convert the stored object to the term's type. When no data object is found, writes do nothing
' and reads return Nothing.
Imports LorroZa.Core.Extensions
Imports Sydatra.Rules.Internals

Namespace Terms
    Friend NotInheritable Class BooleanColumnTerm
        Inherits BooleanTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' An "id" sub-term takes priority over a literal id, and the literal is read only when
            ' the sub-term is absent, so ID stays Nothing whenever IDTerm is set.
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of BooleanColumn)()

            ' Captured once from the node and handed to GetObject on every read; writes ignore it.
            OldValue = node.UseOldValue
        End Sub


        Public Overrides Sub AssignTo(ctx As Sydatra.Rules.Context, that As Term)
            Dim etx = DirectCast(ctx, EntityContext)

            ' The column is resolved again on every call, so an id sub-term can name a different
            ' column each time the rule runs.
            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            ' A missing data object makes the assignment a no-op rather than an error.
            If dal IsNot Nothing Then
                Dim value = that.GetBoolean(ctx)

                ' A source term with no value writes Nothing to the column instead of a default
                ' such as False.
                If value IsNot Nothing Then
                    dal.SetObject(col, value)
                Else
                    dal.SetObject(col, Nothing)
                End If
            End If
        End Sub

        Public Overrides Function GetBoolean(ctx As Sydatra.Rules.Context) As Boolean?
            Dim etx = DirectCast(ctx, EntityContext)

            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal Is Nothing Then Return Nothing

            Dim value = dal.GetObject(col, OldValue)
            ' A stored Nothing reads back as Nothing, so an unset column is distinguishable from
            ' False.
            If value Is Nothing Then Return Nothing

            ' CBool follows Visual Basic conversion rules, so a stored string such as "True" or a
            ' nonzero number also converts.
            Return CBool(value)
        End Function


        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private ReadOnly OldValue As Boolean

        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New(
                     "ext-bool",
                     minSubTerms:=0, maxSubTerms:=1
                     )

                ' Registers "id" as a string sub-term, the name the constructor looks up with
                ' GetTerm.
                RegisterStringTerm("id")
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New BooleanColumnTerm(node)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Follows the same build, write and read flow as BooleanColumnTerm, applied to a date column
    ''' with Date? values.
    ''' </summary>
    Friend NotInheritable Class DateTimeColumnTerm
        Inherits DateTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of DateTimeColumn)()

            OldValue = node.UseOldValue
        End Sub


        Public Overrides Sub AssignTo(ctx As Sydatra.Rules.Context, that As Term)
            Dim etx = DirectCast(ctx, EntityContext)

            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal IsNot Nothing Then
                Dim value = that.GetDate(ctx)

                If value IsNot Nothing Then
                    dal.SetObject(col, value)
                Else
                    dal.SetObject(col, Nothing)
                End If
            End If
        End Sub

        Public Overrides Function GetDate(ctx As Sydatra.Rules.Context) As Date?
            Dim etx = DirectCast(ctx, EntityContext)

            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal Is Nothing Then Return Nothing

            Dim value = dal.GetObject(col, OldValue)
            If value Is Nothing Then Return Nothing

            ' CDate converts the stored object, so a date held as a string is parsed using the
            ' current culture.
            Return CDate(value)
        End Function


        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private ReadOnly OldValue As Boolean


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New(
                     "ext-date",
                     minSubTerms:=0, maxSubTerms:=1
                     )

                RegisterStringTerm("id")
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New DateTimeColumnTerm(node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Follows the same flow again for decimal columns; a Nothing Decimal? from the source is
    ''' written as Nothing.
    ''' </summary>
    Friend NotInheritable Class DecimalColumnTerm
        Inherits DecimalTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID(Of DecimalColumn)()

            OldValue = node.UseOldValue
        End Sub


        Public Overrides Sub AssignTo(ctx As Sydatra.Rules.Context, that As Term)
            Dim etx = DirectCast(ctx, EntityContext)

            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal IsNot Nothing Then
                Dim value = that.GetDecimal(ctx)

                If value IsNot Nothing Then
                    dal.SetObject(col, value)
                Else
                    dal.SetObject(col, Nothing)
                End If
            End If
        End Sub

        Public Overrides Function GetDecimal(ctx As Sydatra.Rules.Context) As Decimal?
            Dim etx = DirectCast(ctx, EntityContext)

            Dim col = etx.LoadExtensionColumn(Node, ID, IDTerm)
            Dim dal = etx.GetDAL(Node, col)

            If dal Is Nothing Then Return Nothing

            Dim value = dal.GetObject(col, OldValue)
            If value Is Nothing Then Return Nothing

            ' CDec converts whatever object the data layer returns, so a stored integer or double
            ' reads back as a Decimal.
            Return CDec(value)
        End Function


        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private ReadOnly OldValue As Boolean


        Friend NotInheritable Class Factory
            Inherits TermFactory


            Friend Sub New()
                MyBase.New(
                     "ext-decimal",
                     minSubTerms:=0, maxSubTerms:=1
                     )

                RegisterStringTerm("id")
            End Sub


            Public Overrides Function Create(node As TreeNode) As Term
                Return New DecimalColumnTerm(node)
            End Function
        End Class
    End Class

End Namespace
