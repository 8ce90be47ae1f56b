Imports System.Linq
Imports Sydatra.Core.Extensions
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Files
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Rules.Queries
Imports QB = LorroZa.Core.Queries

Namespace Library
  ''' <summary>
  ''' Action "for-each-file" runs its nested block once for each stored document ID matched by
  ''' document type, folder, state and the optional "select" clause.
  ''' </summary>
  Friend NotInheritable Class ForEachFile
    Inherits ActionBase

#Region "Factory"

    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()

        MyBase.New("for-each-file", 0, 1, 1, Integer.MaxValue)

        ' The "select" term is parsed by QueryModifier. The constructor validates it once when the
        ' rule is built, and GetFileIDs applies it to a new query on every run.
        RegisterLocalTerm("select", QueryModifier.Factory.Instance)

        OnlyLocalTerms = True

      End Sub

      Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Action
        Return New ForEachFile(node)
      End Function

    End Class

#End Region

#Region "QueryModifier"

    ''' <summary>
    ''' QueryModifier holds the optional "where" and "order-by" clauses of "select". Only "where" is
    ''' checked at build time. An "order-by" item is checked only when it is applied at run time.
    ''' </summary>
    Private NotInheritable Class QueryModifier
      Inherits StringTerm

#Region "Factory"

      Friend NotInheritable Class Factory
        Inherits LocalTermFactory

        ''' <summary>
        ''' One factory instance is created when the type is first used, and every registration
        ''' reuses it through Instance.
        ''' </summary>
        Private Shared _Instance As New Factory()
        Friend Shared ReadOnly Property Instance As Factory
          Get
            Return _Instance
          End Get
        End Property

        Private Sub New()

          MyBase.New(1, 2)

          RegisterLocalTerm("where", Where.Factory.Instance)
          RegisterLocalTerm("order-by", OrderBy.Factory.Instance)

          OnlyLocalTerms = True

        End Sub

        Public Overrides Function Create(node As TreeNode) As Term
          Return New QueryModifier(node)
        End Function

      End Class

#End Region

      Private Sub New(node As TreeNode)
        MyBase.New(node)
      End Sub

      ''' <summary>
      ''' Called on every execution with a fresh FileQuery. The filter from "where" is applied
      ''' before the ordering from "order-by". When neither clause is present, the query is passed
      ''' on unchanged.
      ''' </summary>
      Friend Sub Apply(etx As EntityContext, q As FileQuery)

        Dim whereTerm = TryCast(Node.GetTerm("where", False), Where)
        If whereTerm IsNot Nothing Then whereTerm.Apply(etx, q)

        Dim orderByTerm = TryCast(Node.GetTerm("order-by", False), OrderBy)
        If orderByTerm IsNot Nothing Then orderByTerm.Apply(q)

      End Sub

      ''' <summary>
      ''' Only "where" is handed to the validator. An unsupported "order-by" item is not caught here
      ''' and fails later, inside OrderBy.Apply.
      ''' </summary>
      Friend Sub Validate(ev As FileValidator)

        Dim whereTerm = TryCast(Node.GetTerm("where", False), Where)
        If whereTerm IsNot Nothing Then whereTerm.Validate(ev)

      End Sub

      ''' <summary>
      ''' This term is structural and has no string value, so evaluating it as a string is refused.
      ''' </summary>
      Protected Overrides Function GetStringValue(ctx As Context) As String
        Throw New NotSupportedException()
      End Function

    End Class

    Private NotInheritable Class Where
      Inherits StringTerm

#Region "Factory"

      Friend NotInheritable Class Factory
        Inherits LocalTermFactory

        Private Shared _Instance As New Factory()
        Friend Shared ReadOnly Property Instance As Factory
          Get
            Return _Instance
          End Get
        End Property

        Friend Sub New()

          MyBase.New(1, 1)

        End Sub

        Public Overrides Function Create(node As TreeNode) As Term
          Return New Where(node)
        End Function

      End Class

#End Region

      Private Sub New(node As TreeNode)
        MyBase.New(node)
      End Sub

      ''' <summary>
      ''' The first sub-term is the whole condition. Any later sub-terms are not passed to the
      ''' query.
      ''' </summary>
      Friend Sub Apply(etx As EntityContext, q As FileQuery)
        q.Where(Node.SubTerms(0))
      End Sub

      ''' <summary>
      ''' The whole "where" term goes to the FileValidator, so an invalid condition fails when the
      ''' rule is built, not when it runs.
      ''' </summary>
      Friend Sub Validate(ev As FileValidator)
        ev.Validate(Me)
      End Sub

      Protected Overrides Function GetStringValue(ctx As Context) As String
        Throw New NotSupportedException()
      End Function

    End Class

    Private NotInheritable Class OrderBy
      Inherits StringTerm

#Region "Factory"

      Friend NotInheritable Class Factory
        Inherits LocalTermFactory

        Private Shared _Instance As New Factory()
        Friend Shared ReadOnly Property Instance As Factory
          Get
            Return _Instance
          End Get
        End Property

        Friend Sub New()

          MyBase.New(1, Integer.MaxValue)

          RegisterLocalTerm("column", ColumnTerm.Factory.Instance)
          RegisterLocalTerm("entity", EntityTerm.Factory.Instance)
          ' Unlike the entity action, "order-by" here also accepts "file" items. Each one goes to
          ' the FileQuery overload that takes a FileTerm.
          RegisterLocalTerm("file", FileTerm.Factory.Instance)

          OnlyLocalTerms = True

        End Sub

        Public Overrides Function Create(node As TreeNode) As Term
          Return New OrderBy(node)
        End Function

      End Class

#End Region

      Private Sub New(node As TreeNode)
        MyBase.New(node)
      End Sub

      ''' <summary>
      ''' Items are applied one at a time in the order they are written. A RuleException passes
      ''' through unchanged. Any other error is wrapped with the failing item's node and keyword.
      ''' For example, an error raised by a "column" item becomes "(column): " followed by the
      ''' original message.
      ''' </summary>
      Friend Sub Apply(q As FileQuery)

        For Each t In Node.SubTerms
          Try
            Me.Apply(q, t)
          Catch ex As RuleException
            Throw
          Catch ex As Exception
            Throw New RuleException(t.Node, ex, "({0}): {1}", t.Keyword, ex.Message)
          End Try
        Next

      End Sub

      Private Sub Apply(q As FileQuery, item As Term)

        ' Exact runtime type match: ColumnTerm, EntityTerm and FileTerm are the only accepted
        ' items.
        Select Case item.[GetType]()
          Case GetType(ColumnTerm) : q.OrderBy(TryCast(item, ColumnTerm))
          Case GetType(EntityTerm) : q.OrderBy(TryCast(item, EntityTerm))
          Case GetType(FileTerm) : q.OrderBy(TryCast(item, FileTerm))
          Case Else
            Throw New RuleException(item.Node, "({0}) does not support ({1}).",
                                                             Keyword, item.Keyword)
        End Select

      End Sub

      Protected Overrides Function GetStringValue(ctx As Context) As String
        Throw New NotSupportedException()
      End Function

    End Class

#End Region

    ''' <summary>
    ''' DocTypes and FolderIDs hold the raw text from the node, or Nothing when the term is absent.
    ''' Both are handed to FileQuery as they are.
    ''' </summary>
    Private ReadOnly DocTypes As String
    Private ReadOnly FolderIDs As String
    Private ReadOnly IsActive As Boolean
    Private ReadOnly IsGlobal As Boolean
    Private ReadOnly MaxRows As Integer

    Private Sub New(node As TreeNode)

      MyBase.New(node)

      ' "types" takes precedence over "type". A blank value means no document-type restriction and
      ' skips the existence check.
      If node.Contains("types") Then
        DocTypes = node.GetString("types")
      Else
        DocTypes = node.GetString("type", Nothing)
      End If

      If Not String.IsNullOrWhiteSpace(DocTypes) Then
        For Each T In DocTypes.Splitter(","c)
          If DocumentType.Exists(T) Then Continue For
          Throw New RuleException(node, "Document Type not found: {0}", T)
        Next
      End If

      ' Folder IDs are only read here, not checked. They are handed to the query as given.
      If node.Contains("folders") Then
        FolderIDs = node.GetString("folders")
      Else
        FolderIDs = node.GetString("folder", Nothing)
      End If

      ' If the node does not set them, "active" defaults to True and "global" to False.
      IsActive = node.GetBoolean("active", True)
      IsGlobal = node.GetBoolean("global", False)
      ' A negative "max" is clamped to 0.
      MaxRows = Math.Max(0, node.GetInteger("max", 0))

      ' Unlike the entity action, "select" is always validated here, because there is no view
      ' mode.
      Dim q = TryCast(node.GetTerm("select", False), QueryModifier)
      ' Validation runs once, with a new FileValidator. GetFileIDs applies the same clause on
      ' every run without validating it again.
      If q IsNot Nothing Then q.Validate(New FileValidator())

    End Sub

    ''' <summary>
    ''' Stops at the first child result other than ResumeNext and hands it to ConsumeBreak.
    ''' </summary>
    Protected Overrides Function Execute(ctx As Context) As Control

      Dim etx = DirectCast(ctx, EntityContext)
      ' The query is built and its IDs are requested before the first child block runs.
      Dim ids = Me.GetFileIDs(etx)

      For Each fileId In ids
        ' Each ID is passed as the block's target through ExecuteUsing. A result of
        ' Control.Continue moves on to the next ID. For example, if the block returns any other
        ' result for the second of five IDs, the loop stops there, and the remaining three IDs are
        ' never visited.
        Dim ctl = etx.ExecuteUsing(Node, fileId, 0)
        If ctl <> Control.Continue Then Return ConsumeBreak(ctl)
      Next

      Return Control.Continue

    End Function

    Private Function GetFileIDs(etx As EntityContext) As IEnumerable(Of Integer)

      ' A new FileQuery is built on every execution from the settings read in the constructor.
      ' Because of this, a "where" condition is evaluated against the current context on each run.
      Dim q = New FileQuery(etx, DocTypes, FolderIDs, IsActive, IsGlobal, MaxRows)

      Dim qm = TryCast(Node.GetTerm("select", False), QueryModifier)
      If qm IsNot Nothing Then qm.Apply(etx, q)

      Return q.GetFileIDs()

    End Function

  End Class
End Namespace
