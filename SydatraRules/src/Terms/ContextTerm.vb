' Binds a rule term to one named entry of the evaluation context. The constructor reads the
' identifier and declared data type from the tree node and builds a single typed inner term once.
' GetTarget hands that same instance back for every context, so the type is fixed when the rule
' tree is built, not when it runs. Each inner class reads the entry through the matching typed
' getter on the context. It writes the entry through the context indexer, storing Nothing whenever
' the assigned term evaluates to NULL.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class ContextTerm
        Inherits TermProxy

        ''' <summary>
        ''' Key of the context entry this term reads and writes; it is copied into the inner term.
        ''' </summary>
        Private ReadOnly ID As String
        ''' <summary>
        ''' Typed inner term, built once per node and returned by GetTarget on every evaluation.
        ''' </summary>
        Private ReadOnly Target As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.ID = node.GetID()
            ' Must follow the ID assignment, because CreateTarget passes Me.ID to the inner term
            ' and would pass Nothing if it ran first.
            Me.Target = Me.CreateTarget(node.GetDataType())
        End Sub

#Region "TermProxy Members"

        ''' <summary>
        ''' The context is not needed here. The target is already bound to its key, and ctx reaches
        ''' it through its own getters and AssignTo.
        ''' </summary>
        Protected Overrides Function GetTarget(ctx As Context) As Term
            Return Me.Target
        End Function

#End Region

        ''' <summary>
        ''' Maps the declared data type to the inner class with the matching typed getter. For
        ''' example, DataType.Long yields a LongValue whose GetLong reads ctx.GetLong(ID).
        ''' </summary>
        Private Function CreateTarget(type As DataType) As Term
            Select Case type
                Case DataType.Boolean : Return New BooleanValue(Me.Node, Me.ID)
                Case DataType.Date : Return New DateValue(Me.Node, Me.ID)
                Case DataType.Decimal : Return New DecimalValue(Me.Node, Me.ID)
                Case DataType.Integer : Return New IntegerValue(Me.Node, Me.ID)
                Case DataType.Long : Return New LongValue(Me.Node, Me.ID)
                Case DataType.String : Return New StringValue(Me.Node, Me.ID)
                ' Any other data type fails while the rule tree is built, and the offending type
                ' is passed to the error message.
                Case Else : Throw New RuleException(Me.Node, My.Resources.Resources.ERR_VAR_INVALID_TYPE, type)
            End Select
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Takes no sub-terms; both the key and the data type come from the node itself.
                MyBase.New("context", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New ContextTerm(node)
            End Function
        End Class

        ''' <summary>
        ''' Boolean entry. AssignTo evaluates the source as a Boolean and stores the unwrapped
        ''' value, or Nothing when the source is NULL.
        ''' </summary>
        Private NotInheritable Class BooleanValue
            Inherits BooleanTerm

            Private ReadOnly Property ID As String

            Friend Sub New(node As TreeNode, identifier As String)
                MyBase.New(node)
                Me.ID = identifier
            End Sub

            Public Overrides Sub AssignTo(ctx As Context, that As Term)
                Dim value As Boolean? = that.GetBoolean(ctx)

                ' Unwrapping stores a plain Boolean in the context rather than a nullable; a NULL
                ' source stores Nothing.
                If value.HasValue Then
                    ctx(Me.ID) = value.Value
                Else
                    ctx(Me.ID) = Nothing
                End If
            End Sub

            Public Overrides Function GetBoolean(ctx As Context) As Boolean?
                Return ctx.GetBoolean(Me.ID)
            End Function
        End Class

        ''' <summary>
        ''' Date entry, same pattern. The source is read with GetDate, so any conversion to a date
        ''' is left to the source term.
        ''' </summary>
        Private NotInheritable Class DateValue
            Inherits DateTerm

            Private ReadOnly Property ID As String

            Friend Sub New(node As TreeNode, identifier As String)
                MyBase.New(node)
                Me.ID = identifier
            End Sub

            Public Overrides Sub AssignTo(ctx As Context, that As Term)
                Dim value As Date? = that.GetDate(ctx)

                If value.HasValue Then
                    ctx(Me.ID) = value.Value
                Else
                    ctx(Me.ID) = Nothing
                End If
            End Sub

            Public Overrides Function GetDate(ctx As Context) As Date?
                Return ctx.GetDate(Me.ID)
            End Function
        End Class

        ''' <summary>
        ''' Decimal entry. The source is read with GetDecimal and stored as a plain Decimal, or as
        ''' Nothing.
        ''' </summary>
        Private NotInheritable Class DecimalValue
            Inherits DecimalTerm

            Private ReadOnly Property ID As String

            Friend Sub New(node As TreeNode, identifier As String)
                MyBase.New(node)
                Me.ID = identifier
            End Sub

            Public Overrides Sub AssignTo(ctx As Context, that As Term)
                Dim value As Decimal? = that.GetDecimal(ctx)
                If value.HasValue Then
                    ctx(Me.ID) = value.Value
                Else
                    ctx(Me.ID) = Nothing
                End If
            End Sub

            Public Overrides Function GetDecimal(ctx As Context) As Decimal?
                Return ctx.GetDecimal(Me.ID)
            End Function
        End Class

        ''' <summary>
        ''' Integer entry, stored as a plain Integer, or as Nothing when the source is NULL.
        ''' </summary>
        Private NotInheritable Class IntegerValue
            Inherits IntegerTerm

            Private ReadOnly Property ID As String

            Friend Sub New(node As TreeNode, identifier As String)
                MyBase.New(node)
                Me.ID = identifier
            End Sub

            Public Overrides Sub AssignTo(ctx As Context, that As Term)
                Dim value As Integer? = that.GetInteger(ctx)

                If value.HasValue Then
                    ctx(Me.ID) = value.Value
                Else
                    ctx(Me.ID) = Nothing
                End If
            End Sub

            Public Overrides Function GetInteger(ctx As Context) As Integer?
                Return ctx.GetInteger(Me.ID)
            End Function
        End Class

        ''' <summary>
        ''' Long entry, stored as a plain Long, or as Nothing when the source is NULL.
        ''' </summary>
        Private NotInheritable Class LongValue
            Inherits LongTerm

            Private ReadOnly Property ID As String

            Friend Sub New(node As TreeNode, identifier As String)
                MyBase.New(node)
                Me.ID = identifier
            End Sub

            Public Overrides Sub AssignTo(ctx As Context, that As Term)
                Dim value As Long? = that.GetLong(ctx)

                If value.HasValue Then
                    ctx(Me.ID) = value.Value
                Else
                    ctx(Me.ID) = Nothing
                End If
            End Sub

            Public Overrides Function GetLong(ctx As Context) As Long?
                Return ctx.GetLong(Me.ID)
            End Function
        End Class

        ''' <summary>
        ''' String entry. Here a null string is the NULL case, since String needs no nullable
        ''' wrapper.
        ''' </summary>
        Private NotInheritable Class StringValue
            Inherits StringTerm

            Private ReadOnly Property ID As String

            Friend Sub New(node As TreeNode, identifier As String)
                MyBase.New(node)
                Me.ID = identifier
            End Sub

            Public Overrides Sub AssignTo(ctx As Context, that As Term)
                Dim value As String = that.GetString(ctx)

                If value IsNot Nothing Then
                    ctx(Me.ID) = value
                Else
                    ctx(Me.ID) = Nothing
                End If
            End Sub

            Public Overrides Function GetString(ctx As Context) As String
                Return ctx.GetString(Me.ID, Nothing)
            End Function
        End Class

    End Class

End Namespace
