' Loads query function definitions from XML into a shared registry grouped by function type and
' keyed by id, then answers lookups by id, type and target .NET type. InitFunctions must run
' before any lookup; until then GetFunction returns Nothing (or throws) and GetFunctions yields an
' empty sequence. Each definition's SQL is a format string with a {0} slot, so a chain of
' functions is applied by nesting them in list order. A chain's return type comes from the last
' function in it that declares one.
Imports Sydatra.Core.Collections
Imports Sydatra.Core.Extensions

Namespace Queries

   ''' <summary>
   ''' Specifies information about a Query Function.
   ''' </summary>
   Public NotInheritable Class QueryFunction

      ''' <summary>
      ''' Specifies a built-in aggregate function called <em>COUNT</em>. Value is 'count'.
      ''' </summary>
      Public Const COUNT As String = "count"

      ''' <summary>
      ''' Specifies a built-in date function called <em>DIFF-DAYS</em>. Value is 'diff-days'.
      ''' </summary>
      Public Const DIFF_DAYS As String = "diff-days"

      ''' <summary>
      ''' Specifies a built-in date function called <em>MONTH</em>. Value is 'month'.
      ''' </summary>
      Public Const MONTH As String = "month"

      ''' <summary>
      ''' Specifies a built-in date function called <em>QUARTER</em>. Value is 'quarter'.
      ''' </summary>
      Public Const QUARTER As String = "quarter"

      ''' <summary>
      ''' Specifies a built-in date function called <em>YEAR</em>. Value is 'year'.
      ''' </summary>
      Public Const YEAR As String = "year"

      ''' <summary>
      ''' Outer key is the function type; each inner ListMap is keyed by the function's Id (see
      ''' InitFunctions).
      ''' </summary>
      Private Shared ReadOnly Items As New Dictionary(Of QueryFunctionType, Sydatra.Core.Collections.ListMap(Of String, QueryFunction))
      Private ReadOnly FunctionType As QueryFunctionType
      Private ReadOnly _targetTypes As New HashSet(Of Type)
      Private ReadOnly SQL As String

      Friend Sub New(e As XElement)
         Me._Id = e.@id
         Me._Format = e.@format
         ' Name falls back to the id when the element has no name attribute.
         Me._Name = If(e.@name, Me.Id)
         Me._Description = e.@desc
         Me.FunctionType = e.@type.ToEnum(Of QueryFunctionType)(True)
         Me.SQL = e.@sql

         ' The targets attribute is a comma-separated list of type names, each resolved through
         ' ToType, which throws if a name cannot be resolved.
         Dim targets As String() = e.@targets.Split(","c)
         For Each target As String In targets
            Me._targetTypes.Add(ToType(target))
         Next

         If e.@returns IsNot Nothing Then
            Me._ReturnType = ToType(e.@returns)
         End If

         ' An explicit ops attribute wins. Otherwise a String return type gives StringOps and any
         ' other return type gives NumberOps. With neither attribute, Operators stays Nothing and
         ' HasOperators is False.
         If e.@ops IsNot Nothing Then
            Me._Operators = e.@ops.ToEnum(Of OperatorFlags)(True)
         ElseIf Me.ReturnType IsNot Nothing Then
            If Me.ReturnType.Equals(GetType(String)) Then
               Me._Operators = OperatorFlags.StringOps
            Else
               Me._Operators = OperatorFlags.NumberOps
            End If
         End If

         ' Fixed list choices are read from child list/item elements only for functions whose
         ' operators include list operators; for all others ListItems stays Nothing.
         If Me.HasListOps Then
            Dim l As New List(Of FilterListItem)

            For Each f As XElement In e.Elements(XName.Get("list")).Elements("item")
               l.Add(New FilterListItem(f.@name, f.@value))
            Next

            Me._ListItems = l.AsReadOnly
         End If

      End Sub

      Friend Shared Sub InitFunctions(parent As XElement)
         For Each e As XElement In parent.Elements("function")
            Dim func As New QueryFunction(e)
            Dim l As Sydatra.Core.Collections.ListMap(Of String, QueryFunction) = Nothing
            If Not Items.TryGetValue(func.FunctionType, l) Then
               l = New Sydatra.Core.Collections.ListMap(Of String, QueryFunction)(Function(v) v.Id)
               Items(func.FunctionType) = l
            End If
            l.Add(func)
         Next
      End Sub

      ''' <summary>
      ''' Nothing entries are dropped, and a null or empty array yields an empty list, so callers
      ''' can iterate the result without checks.
      ''' </summary>
      Friend Shared Function ToList(ParamArray funcs() As QueryFunction) As List(Of QueryFunction)
         Dim l As New List(Of QueryFunction)
         If funcs IsNot Nothing AndAlso funcs.Length > 0 Then
            For Each f As QueryFunction In funcs
               If f IsNot Nothing Then l.Add(f)
            Next
         End If
         Return l
      End Function

      ''' <summary>
      ''' Walks the chain backwards so the outermost function that declares a return type decides;
      ''' returns Nothing if no function in the chain declares one.
      ''' </summary>
      Friend Shared Function ToReturnType(funcs As IEnumerable(Of QueryFunction)) As Type
         For Each e As QueryFunction In funcs.Reverse
            If e.ReturnType IsNot Nothing Then
               Return e.ReturnType
            End If
         Next
         Return Nothing
      End Function

      ''' <summary>
      ''' Each function wraps the result so far. With column SQL "col", a first function whose SQL
      ''' is "A({0})" and a second with "B({0})", the result is "B(A(col))". An empty chain returns
      ''' the SQL unchanged.
      ''' </summary>
      Friend Shared Function ToSQL(sql As String, funcs As IEnumerable(Of QueryFunction)) As String
         For Each e As QueryFunction In funcs
            sql = String.Format(e.SQL, sql)
         Next
         Return sql
      End Function

      Private Function IsTarget(type As Type) As Boolean
         Return Me._targetTypes.Contains(type)
      End Function

      ''' <summary>
      ''' Three checks in order: the type has registered functions, the id exists under it, and the
      ''' target type is supported. Each failure returns Nothing unless throwOnError is True. Target
      ''' matching is exact Type equality, so a base or derived type does not match.
      ''' </summary>
      Public Shared Function GetFunction(id As String, type As QueryFunctionType, target As Type, Optional throwOnError As Boolean = False) As QueryFunction
         Dim l As Sydatra.Core.Collections.ListMap(Of String, QueryFunction) = Nothing
         If Not Items.TryGetValue(type, l) Then
            If throwOnError Then Throw New KeyNotFoundException(String.Format("No '{0}' functions found!", type))
            Return Nothing
         End If

         Dim e As QueryFunction = l.GetValue(id)
         If e Is Nothing Then
            If throwOnError Then Throw New KeyNotFoundException(String.Format("Function '{0}' not found!", id))
            Return Nothing
         End If

         If Not e.IsTarget(target) Then
            If throwOnError Then Throw New KeyNotFoundException(String.Format("Function '{0}' does not support '{1}' targets!", e.Name, target.Name))
            Return Nothing
         End If

         Return e
      End Function

      Public Shared Function GetFunctions(type As QueryFunctionType) As IEnumerable(Of QueryFunction)
         Dim l As Sydatra.Core.Collections.ListMap(Of String, QueryFunction) = Nothing
         Items.TryGetValue(type, l)
         If l Is Nothing Then Return Enumerable.Empty(Of QueryFunction)
         Return l
      End Function

      Public Shared Function GetFunctions(type As QueryFunctionType, target As Type) As IEnumerable(Of QueryFunction)
         Dim l As Sydatra.Core.Collections.ListMap(Of String, QueryFunction) = Nothing
         Items.TryGetValue(type, l)
         If l Is Nothing Then Return Enumerable.Empty(Of QueryFunction)
         Return l.Where(Function(item) item.IsTarget(target))
      End Function

      ''' <summary>
      ''' Names without a dot get a "System." prefix, so "Int32" resolves to System.Int32. Dotted
      ''' names are used as given, and Type.GetType is told to throw when resolution fails.
      ''' </summary>
      Private Shared Function ToType(name As String) As Type
         If name.IndexOf("."c) < 0 Then name = "System." & name
         Return Type.GetType(name, True)
      End Function


#Region " Id "
      Public ReadOnly Property Id As String
#End Region

#Region " Format "
      Public ReadOnly Property Format As String
#End Region

#Region " Name "
      Public ReadOnly Property Name As String
#End Region

#Region " Description "
      Public ReadOnly Property Description As String
#End Region

      Public ReadOnly Property HasOperators As Boolean
         Get
            Return Me.Operators.HasValue
         End Get
      End Property

      Public ReadOnly Property HasListOps As Boolean
         Get
            Return Me.HasOperators AndAlso (Me.Operators.Value And OperatorFlags.ListOps) <> 0
         End Get
      End Property

#Region " ListItems "
      Public ReadOnly Property ListItems As IEnumerable(Of FilterListItem)
#End Region

#Region " Operators "
      Public ReadOnly Property Operators As OperatorFlags?
#End Region

#Region " ReturnType "
      Public ReadOnly Property ReturnType As Type
#End Region

#Region " TargetTypes "
      Public ReadOnly Property TargetTypes As IEnumerable(Of Type)
         Get
            Return Me._targetTypes
         End Get
      End Property
#End Region

      Public Function GetTargetTypes() As IEnumerable(Of Type)
         Return Me.TargetTypes
      End Function

      ''' <summary>
      ''' With no Format, the display name is "&lt;Name&gt; of &lt;colName&gt;"; otherwise colName
      ''' fills {0} in Format.
      ''' </summary>
      Public Function FormatName(colName As String) As String
         If Me.Format Is Nothing Then
            Return Me.Name & " of " & colName
         End If

         Return String.Format(Me.Format, colName)
      End Function

      Friend ReadOnly Property IsAggregate As Boolean
         Get
            Return Me.FunctionType = QueryFunctionType.Aggregate
         End Get
      End Property


   End Class

End Namespace
