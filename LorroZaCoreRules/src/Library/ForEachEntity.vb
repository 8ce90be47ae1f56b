' Rule action that runs its body once for each entity ID from one of two sources. If "view" is
' given, a saved view is loaded, its query is optionally limited to descendants of the current
' entity, and its ObjectId column is read. Otherwise an EntityQuery is built from the entity
' types, the active/global/secure flags and the row limit. The optional "select" term can refine
' that query with nested "where" and "order-by" terms. The constructor reads the settings into
' read-only fields and checks types and the where clause early, so rule errors surface when the
' rule is built rather than on first run.
Imports System.Linq
Imports Sydatra.Core.Extensions
Imports Sydatra.Data.Entities
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Rules.Queries
Imports QB = LorroZa.Core.Queries

Namespace Library
  Friend NotInheritable Class ForEachEntity
    Inherits ActionBase

#Region "Factory"

    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()

        MyBase.New("for-each-entity", 0, 1, 1, Integer.MaxValue)

        RegisterLocalTerm("select", QueryModifier.Factory.Instance)

        OnlyLocalTerms = True

      End Sub

      Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Action
        Return New ForEachEntity(node)
      End Function

    End Class

#End Region

#Region "QueryModifier"

    ''' <summary>
    ''' Holds the "select" block. It is read only by structure through Apply and Validate; asking
    ''' for its string value throws.
    ''' </summary>
    Private NotInheritable Class QueryModifier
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
      ''' The where clause is applied before ordering. Either clause may be missing: TryCast then
      ''' yields Nothing and that step is skipped.
      ''' </summary>
      Friend Sub Apply(etx As EntityContext, q As EntityQuery)

        Dim whereTerm = TryCast(Node.GetTerm("where", False), Where)
        If whereTerm IsNot Nothing Then whereTerm.Apply(etx, q)

        Dim orderByTerm = TryCast(Node.GetTerm("order-by", False), OrderBy)
        If orderByTerm IsNot Nothing Then orderByTerm.Apply(q)

      End Sub

      ''' <summary>
      ''' Only the where clause is checked here. The constructor calls this with a fresh
      ''' EntityValidator, so a bad filter fails when the rule is built.
      ''' </summary>
      Friend Sub Validate(ev As EntityValidator)

        Dim whereTerm = TryCast(Node.GetTerm("where", False), Where)
        If whereTerm IsNot Nothing Then whereTerm.Validate(ev)

      End Sub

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
      ''' The factory allows exactly one sub-term, and that term is passed to the query as the
      ''' filter.
      ''' </summary>
      Friend Sub Apply(etx As EntityContext, q As EntityQuery)
        q.Where(Node.SubTerms(0))
      End Sub

      Friend Sub Validate(ev As EntityValidator)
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
      ''' Sort terms are applied in the order written. A RuleException is rethrown unchanged so it
      ''' keeps its own node. Any other exception is wrapped with the failing sub-term's node and
      ''' keyword, for example "(column): message".
      ''' </summary>
      Friend Sub Apply(q As EntityQuery)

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

      ''' <summary>
      ''' Dispatch compares exact runtime types, so a subclass of ColumnTerm or EntityTerm would
      ''' fall to Case Else and be rejected.
      ''' </summary>
      Private Sub Apply(q As EntityQuery, item As Term)

        Select Case item.[GetType]()
          Case GetType(ColumnTerm) : q.OrderBy(TryCast(item, ColumnTerm))
          Case GetType(EntityTerm) : q.OrderBy(TryCast(item, EntityTerm))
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
    ''' Exactly one source is set: ViewID when "view" is present, otherwise EntTypes (which may
    ''' still be Nothing if neither "types" nor "type" is given).
    ''' </summary>
    Private ReadOnly EntTypes As String
    Private ReadOnly IsActive As Boolean
    Private ReadOnly IsGlobal As Boolean
    Private ReadOnly IsSecure As Boolean
    Private ReadOnly MaxRows As Integer
    Private ReadOnly ViewID As String

    Private Sub New(node As TreeNode)

      MyBase.New(node)

      IsActive = node.GetBoolean("active", True)
      IsGlobal = node.GetBoolean("global", False)
      IsSecure = node.GetBoolean("secure", False)
      ' Negative limits are clamped, so a "max" of -5 becomes 0.
      MaxRows = Math.Max(0, node.GetInteger("max", 0))

      ' A view takes precedence. In that case "types", "type" and "select" are neither read nor
      ' validated here.
      If node.Contains("view") Then

        ViewID = node.GetString("view")

      Else

        ' "types" wins over "type". The value is split on commas, and each part must name an
        ' existing entity type, e.g. "a,b" fails on the first missing one.
        If node.Contains("types") Then
          EntTypes = node.GetString("types")
        Else
          EntTypes = node.GetString("type", Nothing)
        End If

        If Not String.IsNullOrWhiteSpace(EntTypes) Then
          For Each T In EntTypes.Splitter(","c)
            If EntityType.Exists(T) Then Continue For
            Throw New RuleException(node, "Entity Type not found: {0}", T)
          Next
        End If

        Dim q = TryCast(node.GetTerm("select", False), QueryModifier)
        If q IsNot Nothing Then q.Validate(New EntityValidator())

      End If

    End Sub

    ''' <summary>
    ''' All IDs are gathered before the loop. The first body run that returns anything other than
    ''' Continue ends the loop, and ConsumeBreak decides what this action returns.
    ''' </summary>
    Protected Overrides Function Execute(ctx As Context) As Control

      Dim etx = DirectCast(ctx, EntityContext)
      Dim ids = Me.GetEntityIDs(etx)

      For Each entId In ids
        Dim ctl = etx.ExecuteUsing(Node, entId, 0)
        If ctl <> Control.Continue Then Return ConsumeBreak(ctl)
      Next

      Return Control.Continue

    End Function

    Private Function GetEntityIDs(etx As EntityContext) As IEnumerable(Of Integer)

      If ViewID IsNot Nothing Then

        Return QueryEntityIDs(etx)

      Else

        ' The "select" modifier is applied after the base query is built from types, flags and row
        ' limit.
        Dim q = New EntityQuery(etx, EntTypes, IsActive, IsGlobal, IsSecure, MaxRows)

        Dim qm = TryCast(Node.GetTerm("select", False), QueryModifier)
        If qm IsNot Nothing Then qm.Apply(etx, q)

        Return q.GetEntityIDs()

      End If

    End Function

    ''' <summary>
    ''' Rows are read from the start up to MaxRows, and the ObjectId value of each row is converted
    ''' to Integer. The IDs are collected into a list before the loop runs.
    ''' </summary>
    Private Function QueryEntityIDs(etx As EntityContext) As IEnumerable(Of Integer)

      Dim q = Me.CreateQuery(etx)
      Dim ix = Me.GetObjectIndex(q)
      Dim result = New List(Of Integer)()

      For Each row In q.Execute(0, MaxRows).Rows
        result.Add(CInt(row(ix)))
      Next

      Return result

    End Function

    ''' <summary>
    ''' Unless "global" is set, the palette's "DescendantsOnly" filter is added and bound to the
    ''' current DAL entity ID. A view or palette lacking that filter raises a RuleException.
    ''' </summary>
    Private Function CreateQuery(etx As EntityContext) As QB.Query

      Dim view = ElementWithCustomId(Of QB.View, Integer).Load(ViewID)
      If view Is Nothing Then Throw New RuleException(Node, "View not found: {0}", ViewID)

      Dim palette = view.LoadPalette()
      Dim q = view.CreateQuery(palette, True, True)

      If Not IsGlobal Then

        Dim key = "DescendantsOnly"
        Dim cf = q.Palette.Filter(key)
        If cf Is Nothing Then Throw New RuleException(Node, "Context Filter not found: {0}", key)

        q.Filters.Add(cf.CreateFilter("entityId", etx.DAL.EntId))

      End If

      Return q

    End Function

    ''' <summary>
    ''' Looks up the position of the ObjectId column; a view without it cannot supply entity IDs and
    ''' throws.
    ''' </summary>
    Private Function GetObjectIndex(q As QB.Query) As Integer
      Const key = "ObjectId"
      Dim ix = q.Columns.IndexOf(key)
      If ix < 0 Then Throw New RuleException(Node, "Key column '{0}' not found!", key)
      Return ix
    End Function

  End Class
End Namespace
