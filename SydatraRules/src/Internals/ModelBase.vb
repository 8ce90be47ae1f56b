' Turns one XML rule element into a node that holds its keyword, script name, optional line number
' and a map from attribute name to string, then reads those strings back as typed values. Each
' typed getter works the same way: a default is returned only when the attribute is absent,
' otherwise the string comes from GetString and is parsed. A missing name or an unparsable value
' raises RuleCompileException tied to this node. The copy constructor builds derived nodes such as
' TermNode from an existing node without the XML.
Imports System.Globalization
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Namespace Internals

    Public Class SyntaxTreeNode

#Region " Constants "

        ''' <summary>
        ''' Allows a sign, surrounding whitespace and group separators, but no decimal point or
        ''' exponent. With a provider of Nothing the current culture applies, so under en-US " 1,234
        ''' " parses to 1234 while "1.5" fails.
        ''' </summary>
        Private Const INT_STYLE As NumberStyles = NumberStyles.AllowLeadingSign Or NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowThousands
        Private Const VALUE As String = "value"

#End Region

#Region " Static Fields "

        ''' <summary>
        ''' Case-insensitive map from type names to DataType, with aliases: "Int32" and "int" both
        ''' give Integer, and "text" and "string" both give String.
        ''' </summary>
        Private Shared ReadOnly DataTypes As New Dictionary(Of String, DataType)(StringComparer.OrdinalIgnoreCase) From {
            {"bool", DataType.[Boolean]},
            {"boolean", DataType.[Boolean]},
            {"date", DataType.Date},
            {"decimal", DataType.Decimal},
            {"int", DataType.Integer},
            {"int32", DataType.Integer},
            {"long", DataType.Long},
            {"int64", DataType.Long},
            {"string", DataType.[String]},
            {"text", DataType.[String]}
        }

#End Region

#Region " Local Fields "

        ''' <summary>
        ''' Keyed by the attribute's local name with the default case-sensitive comparer, so "Value"
        ''' and "value" are separate entries and namespace prefixes are dropped.
        ''' </summary>
        Private ReadOnly Attributes As New Dictionary(Of String, String)
        Private _Keyword As String
        Private _ScriptName As String
        Private _ScriptLine As Nullable(Of Integer)

#End Region

#Region " Local Properties "

        Public ReadOnly Property Keyword As String
            Get
                Return _Keyword
            End Get
        End Property

        Public ReadOnly Property ScriptName As String
            Get
                Return _ScriptName
            End Get
        End Property

        Public ReadOnly Property ScriptLine As Nullable(Of Integer)
            Get
                Return _ScriptLine
            End Get
        End Property

        Public ReadOnly Property HasValue As Boolean
            Get
                Return Contains(VALUE)
            End Get
        End Property

#End Region

#Region " Constructor "

        Protected Friend Sub New(name As String, node As XElement)
            _ScriptName = name
            Dim info As IXmlLineInfo = node
            ' Line information exists only when the XML was loaded with line info kept; otherwise
            ' ScriptLine stays Nothing.
            If info.HasLineInfo Then _ScriptLine = info.LineNumber
            _Keyword = node.Name.LocalName
            ' Gather the attributes.
            For Each attribute As XAttribute In node.Attributes
                ' Attributes in different namespaces that share a local name overwrite each other,
                ' and the last one read wins.
                Attributes(attribute.Name.LocalName) = attribute.Value
            Next attribute
            ' If "value" hasn't been set yet, then use the inner text as the value.
            If Not Attributes.ContainsKey(VALUE) Then
                Dim text As String = GetTextValue(node)
                If Not String.IsNullOrWhiteSpace(text) Then Attributes(VALUE) = text
            End If
        End Sub

        ''' <summary>
        ''' Copies keyword, location and attributes into this node's own dictionary, so a derived
        ''' node can be made from an existing one.
        ''' </summary>
        Protected Sub New(node As SyntaxTreeNode)
            _Keyword = node.Keyword
            _ScriptName = node.ScriptName
            _ScriptLine = node.ScriptLine
            ' Gather the attributes.
            For Each attribute As KeyValuePair(Of String, String) In node.Attributes
                Attributes(attribute.Key) = attribute.Value
            Next
        End Sub

#End Region

#Region " Local Methods "

        Public Function Contains(name As String) As Boolean
            Return Attributes.ContainsKey(name)
        End Function

        ''' <summary>
        ''' The default applies only to a missing attribute: a present but unparsable one still
        ''' throws. Without a default, a missing attribute throws the not-found error from
        ''' GetString. Boolean.TryParse accepts "true" or "false" in any case, so "yes" and "1"
        ''' fail.
        ''' </summary>
        Public Function GetBoolean(name As String, Optional def As Nullable(Of Boolean) = Nothing) As Boolean
            If def.HasValue AndAlso Not Contains(name) Then Return def.Value
            Dim str As String = GetString(name)
            Dim val As Boolean = False
            If Not Boolean.TryParse(str, val) Then Throw New RuleCompileException(Me, My.Resources.ERR_ATTRIBUTE_INVALID_BOOL, name)
            Return val
        End Function

        Public Function GetBooleanValue() As Boolean
            Return GetBoolean(VALUE)
        End Function

        ''' <summary>
        ''' Date.TryParse uses the current culture, so the same text can give a different date, or
        ''' fail, under other regional settings.
        ''' </summary>
        Public Function GetDate(name As String, Optional def As Nullable(Of Date) = Nothing) As Date
            If def.HasValue AndAlso Not Contains(name) Then Return def.Value
            Dim str As String = GetString(name)
            Dim val As Date = Nothing
            If Not Date.TryParse(str, val) Then Throw New RuleCompileException(Me, My.Resources.ERR_ATTRIBUTE_INVALID_DATE, name)
            Return val
        End Function

        Public Function GetDateValue() As Date
            Return GetDate(VALUE)
        End Function

        Public Function GetDecimal(name As String, Optional def As Nullable(Of Decimal) = Nothing) As Decimal
            If def.HasValue AndAlso Not Contains(name) Then Return def.Value
            Dim str As String = GetString(name)
            Dim val As Decimal = 0
            If Not Decimal.TryParse(str, val) Then Throw New RuleCompileException(Me, My.Resources.ERR_ATTRIBUTE_INVALID_DECIMAL, name)
            Return val
        End Function

        Public Function GetDecimalValue() As Decimal
            Return GetDecimal(VALUE)
        End Function

        ''' <summary>
        ''' Names match case-insensitively, and Enum.Parse also accepts numeric text, so "5"
        ''' succeeds even when no member has that value. Any failure becomes a compile error that
        ''' lists the valid names.
        ''' </summary>
        Public Function GetEnum(Of TEnum As Structure)(name As String, Optional def As Nullable(Of TEnum) = Nothing) As TEnum
            If def.HasValue AndAlso Not Contains(name) Then Return def.Value
            Dim str As String = GetString(name)
            Try
                Return DirectCast([Enum].Parse(GetType(TEnum), str, True), TEnum)
            Catch ex As Exception
                Throw New RuleCompileException(Me, ex, My.Resources.ERR_ATTRIBUTE_INVALID_ENUM, name, GetEnumMembers(Of TEnum)())
            End Try
        End Function

        Public Function GetInteger(name As String, Optional def As Nullable(Of Integer) = Nothing) As Integer
            If def.HasValue AndAlso Not Contains(name) Then Return def.Value
            Dim str As String = GetString(name)
            Dim val As Integer = 0
            ' Goes through the TryParse overload below so that INT_STYLE applies; out-of-range
            ' values fail and throw.
            If Not TryParse(str, val) Then Throw New RuleCompileException(Me, My.Resources.ERR_ATTRIBUTE_INVALID_INT32, name)
            Return val
        End Function

        Public Function GetIntegerValue() As Integer
            Return GetInteger(VALUE)
        End Function

        ''' <summary>
        ''' On failure, including overflow, this returns False and sets val to 0.
        ''' </summary>
        Public Function TryParse(str As String, ByRef val As Integer) As Boolean
            Return Integer.TryParse(str, INT_STYLE, Nothing, val)
        End Function

        Public Function GetLong(name As String, Optional def As Nullable(Of Long) = Nothing) As Long
            If def.HasValue AndAlso Not Contains(name) Then Return def.Value
            Dim str As String = GetString(name)
            Dim val As Long = 0
            If Not TryParse(str, val) Then Throw New RuleCompileException(Me, My.Resources.ERR_ATTRIBUTE_INVALID_INT64, name)
            Return val
        End Function

        Public Function GetLongValue() As Long
            Return GetLong(VALUE)
        End Function

        Public Function TryParse(str As String, ByRef val As Long) As Boolean
            Return Long.TryParse(str, INT_STYLE, Nothing, val)
        End Function

        ''' <summary>
        ''' Each typed getter that is called without a default, or for a present attribute, ends
        ''' here.
        ''' </summary>
        Public Function GetString(name As String) As String
            Dim val As String = Nothing
            If Not Attributes.TryGetValue(name, val) Then Throw New RuleCompileException(Me, My.Resources.ERR_ATTRIBUTE_NOT_FOUND, name)
            Return val
        End Function

        ''' <summary>
        ''' Unlike the typed getters, a present attribute comes back as is, even when empty.
        ''' </summary>
        Public Function GetString(name As String, def As String) As String
            If Not Contains(name) Then Return def
            Return GetString(name)
        End Function

        Public Function GetStringValue() As String
            Return GetString(VALUE)
        End Function

        Public Function GetDataType() As DataType
            ' The name is trimmed before the case-insensitive lookup, so " Int64 " resolves to
            ' Long. A missing type attribute fails in GetString first.
            Dim name As String = GetString("type").Trim()
            Dim val As DataType = Nothing
            If Not DataTypes.TryGetValue(name, val) Then Throw New RuleCompileException(Me, "Type '{0}' not supported.", name)
            Return val
        End Function

        Public Function GetID() As String
            Return GetString("id")
        End Function

        Public Function HasID() As Boolean
            Return Contains("id")
        End Function

        Public Function GetPath() As String
            Return GetString("path")
        End Function

        Public Function HasPath() As Boolean
            Return Contains("path")
        End Function

        Public Function GetSeparator(Optional def As String = ",") As String
            Return GetString("sep", def)
        End Function

        ''' <summary>
        ''' "ci" takes precedence when present and must then be a valid Boolean; otherwise
        ''' "ignore-case" is read, defaulting to False.
        ''' </summary>
        Public Function IgnoreCase() As Boolean
            If Contains("ci") Then Return GetBoolean("ci")
            Return GetBoolean("ignore-case", False)
        End Function

        Friend Function IsContext() As Boolean
            Return GetBoolean("context", False)
        End Function

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Builds the option list for the enum error: names A, B give "'A' or 'B'", names A, B, C
        ''' give "'A', 'B', or 'C'", and a single name gives "'A'".
        ''' </summary>
        Private Shared Function GetEnumMembers(Of TEnum As Structure)() As String
            Dim sb As New StringBuilder()
            Dim arr As String() = [Enum].GetNames(GetType(TEnum))
            For index As Integer = 0 To arr.Length - 1
                If index > 0 Then
                    If arr.Length > 2 Then
                        sb.Append(", ")
                    Else
                        sb.Append(" ")
                    End If
                    If index = arr.Length - 1 Then sb.Append("or ")
                End If
                sb.Append("'")
                sb.Append(arr(index))
                sb.Append("'")
            Next index
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Joins only the element's direct text children, including CDATA since it derives from
        ''' XText, and skips text inside child elements: &lt;x&gt;a&lt;b&gt;c&lt;/b&gt;d&lt;/x&gt;
        ''' yields "ad".
        ''' </summary>
        Private Shared Function GetTextValue(e As XElement) As String
            Dim sb As New StringBuilder()
            Dim str As String = e.Value
            For Each text As XText In e.Nodes().OfType(Of XText)()
                sb.Append(text.Value)
            Next text
            Return sb.ToString()
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Node for a term element. SubTerms is never Nothing after construction through the copy
    ''' constructor, which substitutes an empty collection.
    ''' </summary>
    Public NotInheritable Class TermNode
        Inherits SyntaxTreeNode

        Public ReadOnly Property SubTerms As TermCollection

        Friend Sub New(source As String, node As XElement, terms As TermCollection)
            MyBase.New(source, node)
            Me.SubTerms = terms
        End Sub

        Friend Sub New(node As SyntaxTreeNode, Optional terms As TermCollection = Nothing)
            MyBase.New(node)
            Me.SubTerms = If(terms, New TermCollection())
        End Sub

        Public Function GetTerm(keyword As String, Optional required As Boolean = True) As Term
            Return SubTerms.GetTerm(Me, keyword, required)
        End Function

        Public Function GetTerms(keyword As String, Optional min As Integer = 0, Optional max As Integer = Integer.MaxValue) As List(Of Term)
            Return SubTerms.GetTerms(Me, keyword, min, max)
        End Function

    End Class

End Namespace
