' Captures one XML element of a rule source: its keyword from the element name, source ID and name
' from the compiler context, a line number when the reader kept one, string attributes, and child
' terms and actions. Typed getters look up an attribute, expand aliases through the context and
' parse the result. A missing or malformed value raises a RuleException naming the node. Element
' text stands in for a missing value attribute, so the Get...Value helpers work for both forms.
Imports Sydatra.Config
Imports Sydatra.Convert
Imports Sydatra.Extensions
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Namespace Internals
	Public NotInheritable Class TreeNode
		''' <summary>
		''' Attribute read by the Get...Value helpers; GetAttributes also fills it from the
		''' element's text.
		''' </summary>
		Private Const [VALUE] As String = "value"

		Friend Sub New(ByVal ctx As CompilerContext, ByVal node As XElement, Optional ByVal subTerms As TermCollection = Nothing, Optional ByVal subActions As ActionCollection = Nothing)
			_Context = ctx
			_Keyword = node.Name.LocalName
			_SourceID = ctx.SourceID
			_SourceName = ctx.SourceName
			_SourceLine = GetLineNumber(node)
			Attributes = GetAttributes(node)
			_SubTerms = If(subTerms, New TermCollection)
			_SubActions = If(subActions, New ActionCollection)
		End Sub

		''' <summary>
		''' Copies the source position and a separate attribute dictionary from another node, but
		''' not its sub-terms or actions. Those come only from the arguments, and otherwise start
		''' empty.
		''' </summary>
		Friend Sub New(ByVal that As TreeNode, Optional ByVal subTerms As TermCollection = Nothing, Optional ByVal subActions As ActionCollection = Nothing)
			_Context = that.Context
			_Keyword = that.Keyword
			_SourceID = that.SourceID
			_SourceName = that.SourceName
			_SourceLine = that.SourceLine
			Attributes = New Dictionary(Of String, String)(that.Attributes)
			_SubTerms = If(subTerms, New TermCollection)
			_SubActions = If(subActions, New ActionCollection)
		End Sub

		Public ReadOnly Property Context As CompilerContext
		Public ReadOnly Property Keyword As String
		Public ReadOnly Property SourceID As Guid?
		Public ReadOnly Property SourceName As String
		Public ReadOnly Property SourceLine As Integer?
		Public ReadOnly Property SubTerms As TermCollection
		Public ReadOnly Property SubActions As ActionCollection
		Private ReadOnly Attributes As Dictionary(Of String, String)

		Public Function GetAction(ByVal keyword As String, Optional ByVal required As Boolean = True) As Action
			Return SubActions.GetAction(Me, keyword, required)
		End Function

		Public Function GetActions(ByVal keyword As String, Optional ByVal min As Integer = 0, Optional ByVal max As Integer = Integer.MaxValue) As List(Of Action)
			Return SubActions.GetActions(Me, keyword, min, max)
		End Function

		Public Function HasActions() As Boolean
			Return SubActions.Count > 0
		End Function

		Public Function GetTerm(ByVal keyword As String, Optional ByVal required As Boolean = True) As Term
			Return SubTerms.GetTerm(Me, keyword, required)
		End Function

		Public Function GetTerms(ByVal keyword As String, Optional ByVal min As Integer = 0, Optional ByVal max As Integer = Integer.MaxValue) As List(Of Term)
			Return SubTerms.GetTerms(Me, keyword, min, max)
		End Function

		Public Function HasTerms() As Boolean
			Return SubTerms.Count > 0
		End Function

		Public Function Contains(ByVal name As String) As Boolean
			Return Attributes.ContainsKey(name)
		End Function

		''' <summary>
		''' If def is given, an absent attribute returns def, but a present and unparsable one still
		''' throws. Without def, a missing attribute throws from GetString. Example: "yes" throws,
		''' because Boolean.TryParse accepts only true or false.
		''' </summary>
		Public Function GetBoolean(ByVal name As String, Optional ByVal def As Boolean? = Nothing) As Boolean
			If def.HasValue AndAlso Not Contains(name) Then Return def.Value
			Dim val As Boolean
			If Not Boolean.TryParse(GetString(name), val) Then Throw New RuleException(Me, My.Resources.ERR_ATTRIBUTE_INVALID_BOOL, name)
			Return val
		End Function

		Public Function GetDate(ByVal name As String, Optional ByVal def As Date? = Nothing) As Date
			If def.HasValue AndAlso Not Contains(name) Then Return def.Value
			Dim val As Date
			If Not Date.TryParse(GetString(name), val) Then Throw New RuleException(Me, My.Resources.ERR_ATTRIBUTE_INVALID_DATE, name)
			Return val
		End Function

		Public Function GetDecimal(ByVal name As String, Optional ByVal def As Decimal? = Nothing) As Decimal
			If def.HasValue AndAlso Not Contains(name) Then Return def.Value
			Dim val As Decimal
			If Not Decimal.TryParse(GetString(name), val) Then Throw New RuleException(Me, My.Resources.ERR_ATTRIBUTE_INVALID_DECIMAL, name)
			Return val
		End Function

		Public Function GetEnum(Of TEnum As Structure)(ByVal name As String, Optional ByVal def As TEnum? = Nothing) As TEnum
			If def.HasValue AndAlso Not Contains(name) Then Return def.Value
			Dim str = GetString(name)
			Dim val = New TEnum()
			' The error message receives the names of TEnum's members.
			If Not StringExtensions.TryParse(str, val) Then Throw New RuleException(Me, My.Resources.ERR_ATTRIBUTE_INVALID_ENUM, name, RuleException.GetEnumNames(Of TEnum)())
			Return val
		End Function

		Public Function GetInteger(ByVal name As String, Optional ByVal def As Integer? = Nothing) As Integer
			If def.HasValue AndAlso Not Contains(name) Then Return def.Value
			Dim val As Integer
			If Not StringExtensions.TryParse(GetString(name), val) Then Throw New RuleException(Me, My.Resources.ERR_ATTRIBUTE_INVALID_INT32, name)
			Return val
		End Function

		Public Function GetLong(ByVal name As String, Optional ByVal def As Long? = Nothing) As Long
			If def.HasValue AndAlso Not Contains(name) Then Return def.Value
			Dim val As Long
			If Not StringExtensions.TryParse(GetString(name), val) Then Throw New RuleException(Me, My.Resources.ERR_ATTRIBUTE_INVALID_INT64, name)
			Return val
		End Function

		Public Function GetString(ByVal name As String) As String
			Dim val As String = Nothing
			If Not Attributes.TryGetValue(name, val) Then Throw New RuleException(Me, My.Resources.ERR_ATTRIBUTE_NOT_FOUND, name)
			' Aliases are expanded on every read, after lookup. Defaults returned by the typed
			' getters and by the overload below are not expanded.
			Return Context.ExpandAliases(Me, val)
		End Function

		Public Function GetString(ByVal name As String, ByVal def As String) As String
			If Not Contains(name) Then Return def
			Return GetString(name)
		End Function

		Public Function GetBooleanValue() As Boolean
			' Passing Nothing as def makes the value required, so a missing one throws instead of
			' falling back to a default.
			Return GetBoolean([VALUE], Nothing)
		End Function

		Public Function GetDateValue() As Date
			Return GetDate([VALUE], Nothing)
		End Function

		Public Function GetDecimalValue() As Decimal
			Return GetDecimal([VALUE], Nothing)
		End Function

		Public Function GetEnumValue(Of TEnum As Structure)() As TEnum
			Return GetEnum(Of TEnum)([VALUE], Nothing)
		End Function

		Public Function GetIntegerValue() As Integer
			Return GetInteger([VALUE], Nothing)
		End Function

		Public Function GetLongValue() As Long
			Return GetLong([VALUE], Nothing)
		End Function

		Public Function GetStringValue() As String
			Return GetString([VALUE])
		End Function

		Public Function HasValue() As Boolean
			Return Contains([VALUE])
		End Function

		' =====================================================================
		' Utilities
		' =====================================================================

		Private Shared Function GetAttributes(ByVal e As XElement) As Dictionary(Of String, String)
			Dim dict = New Dictionary(Of String, String)
			For Each attr In e.Attributes
				' Only local names are kept, so attributes that differ only by namespace overwrite
				' each other, and the later one wins.
				dict(attr.Name.LocalName) = attr.Value
			Next
			' An explicit value attribute wins over element text. Empty or whitespace text is not
			' stored, so HasValue stays False. Text is stored untrimmed: <x> 5 </x> gives " 5 ".
			If Not dict.ContainsKey([VALUE]) Then
				Dim val = GetTextValue(e)
				If Not String.IsNullOrWhiteSpace(val) Then dict([VALUE]) = val
			End If
			Return dict
		End Function

		Private Shared Function GetLineNumber(ByVal e As XElement) As Integer?
			' Line info exists only when the XML was loaded with line information kept; otherwise
			' SourceLine is Nothing.
			If CType(e, IXmlLineInfo).HasLineInfo() Then
				Return CType(e, IXmlLineInfo).LineNumber
			Else
				Return Nothing
			End If
		End Function

		Private Shared Function GetTextValue(ByVal e As XElement) As String
			Dim sb As New StringBuilder
			' Only direct text and CDATA children are joined, since XCData derives from XText.
			' Text inside child elements is ignored.
			For Each txt In e.Nodes().OfType(Of XText)
				sb.Append(txt.Value)
			Next
			Return sb.ToString()
		End Function

		' =====================================================================
		' Traversal
		' =====================================================================

		Public Iterator Function IterateTerms(ByVal ctx As Context, Optional ByVal skip As Integer = Nothing) As IEnumerable(Of Term)
			For Each arg In SubTerms.Skip(skip)
				Dim list = TryCast(arg, IListRef)
				If list IsNot Nothing Then
					For Each t In list.Iterate(ctx)
						Yield t
					Next
				Else
					Yield arg
				End If
			Next
		End Function

	End Class
End Namespace
