' Extension helpers that read the attributes rules share (id, name, path, type, separators, null
' handling, case and scope flags) from a TreeNode, so each action or term reads them the same way.
' Most are thin wrappers over the node's GetString, GetBoolean, GetDecimal and Contains.
' GetDataType maps type names to DataType through a fixed table, and GetJoinSeparator turns escape
' spellings into real characters. The "null" attribute is read by three helpers with different
' meanings, so a single value can affect several of them at once.
Imports System.Runtime.CompilerServices

Namespace Internals

  Public Module TreeNodeExtensions

    ''' <summary>
    ''' Lookup ignores case, and several spellings map to one type: "Int", "INT32" and "int" all
    ''' give DataType.Integer.
    ''' </summary>
    Private ReadOnly DataTypes As _
      New Dictionary(Of String, DataType)(StringComparer.OrdinalIgnoreCase) From {
      {"bool", DataType.Boolean},
      {"boolean", DataType.Boolean},
      {"date", DataType.Date},
      {"decimal", DataType.Decimal},
      {"int", DataType.Integer},
      {"int32", DataType.Integer},
      {"long", DataType.Long},
      {"int64", DataType.Long},
      {"string", DataType.String},
      {"text", DataType.String}
    }

    <Extension>
    Public Function GetDataType(node As TreeNode) As DataType
      ' Trimming lets a padded value such as " long " still match the table.
      Dim value As String = node.GetString("type").Trim()
      Dim res As DataType
      ' Any name outside the table, for example "float", fails at this point with a RuleException
      ' that carries the node.
      If Not DataTypes.TryGetValue(value, res) Then _
        Throw New RuleException(node, "Data type not supported: {0}", value)
      Return res
    End Function

    <Extension>
    Public Function GetID(node As TreeNode) As String
      Return node.GetString("id")
    End Function

    <Extension>
    Public Function GetID(node As TreeNode, def As String) As String
      Return node.GetString("id", def)
    End Function

    <Extension>
    Public Function GetName(node As TreeNode) As String
      Return node.GetString("name")
    End Function

    <Extension>
    Public Function GetNullValue(node As TreeNode) As Decimal
      ' The default is Nothing, which for a Decimal is zero, so a missing "null" attribute reads
      ' as 0.
      Return node.GetDecimal("null", Nothing)
    End Function

    <Extension>
    Public Function GetPath(node As TreeNode) As String
      Return node.GetString("path")
    End Function

    <Extension>
    Public Function GetSeparator(node As TreeNode, Optional def As String = ",") As String
      Return node.GetString("sep", def)
    End Function

    <Extension>
    Public Function GetJoinSeparator(node As TreeNode, Optional def As String = ",") As String
      Dim sep As String = node.GetSeparator(def)
      ' Only values starting with a backslash are translated, and ToLower makes "\N" behave like
      ' "\n"; "\n" becomes CRLF, "\t" a tab, and any other value such as "\s" is returned
      ' unchanged.
      If sep IsNot Nothing AndAlso sep.Length > 0 AndAlso sep.Chars(0) = "\"c Then
        Select Case sep.ToLower()
          Case "\n" : Return vbCrLf
          Case "\t" : Return vbTab
          Case Else ' As is...
        End Select
      End If
      Return sep
    End Function

    <Extension>
    Public Function HasID(node As TreeNode) As Boolean
      Return node.Contains("id")
    End Function

    <Extension>
    Public Function HasName(node As TreeNode) As Boolean
      Return node.Contains("name")
    End Function

    <Extension>
    Public Function HasNullValue(node As TreeNode) As Boolean
      Return node.Contains("null")
    End Function

    <Extension>
    Public Function HasPath(node As TreeNode) As Boolean
      Return node.Contains("path")
    End Function

    <Extension>
    Public Function IgnoreCase(node As TreeNode) As Boolean
      ' When both "ci" and "ignore-case" are present, "ci" decides; its default of Nothing reads
      ' as False.
      If node.Contains("ci") Then
        ' The terse form has priority.
        Return node.GetBoolean("ci", Nothing)
      Else
        Return node.GetBoolean("ignore-case", False)
      End If
    End Function

    <Extension>
    Public Function IsContext(node As TreeNode) As Boolean
      Return node.GetBoolean("context", False)
    End Function

    <Extension>
    Public Function IsLocal(node As TreeNode) As Boolean
      Return node.GetBoolean("local", False)
    End Function

    <Extension>
    Public Function IsGlobal(node As TreeNode) As Boolean
      Return node.GetBoolean("global", False)
    End Function

    <Extension>
    Public Function SkipNulls(node As TreeNode) As Boolean
      ' The comparison is exact and case-sensitive, so "Skip" does not count. The same "null"
      ' attribute also makes HasNullValue return True.
      Return String.Equals(node.GetString("null"), "skip")
    End Function

  End Module

End Namespace
