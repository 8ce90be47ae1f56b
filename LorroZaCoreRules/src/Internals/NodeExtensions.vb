Imports System.Runtime.CompilerServices
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security

Namespace Internals

  Friend Module NodeExtensions

    ''' <summary>
    ''' The column is loaded only to prove it exists. The caller receives the raw id text, not the
    ''' column.
    ''' </summary>
    <Extension>
    Friend Function GetColumnID(node As TreeNode) As String
      Dim text = node.GetID
      Dim col = ExtensionColumn.Load(text)
      If col Is Nothing Then Throw New RuleException(node, "Extension Column '{0}' not found.", text)
      Return text
    End Function

    ''' <summary>
    ''' As GetColumnID, where the column must also be of type T.
    ''' </summary>
    <Extension>
    Friend Function GetID(Of T As ExtensionColumn)(node As TreeNode) As String
      Dim text = node.GetID
      ' Nothing from Load also fails this test, because TypeOf on Nothing is never T, so a missing
      ' column and a column of another type both throw.
      If TypeOf ExtensionColumn.Load(text) IsNot T Then Throw New RuleException(node, "Extension Column '{0}' not found.", text).AddTag("Type", GetType(T).Name)
      Return text
    End Function

    ''' <summary>
    ''' Returns Nothing when the node has no "item" entry or when that entry is blank or whitespace;
    ''' any other text comes back as stored, untrimmed.
    ''' </summary>
    <Extension>
    Friend Function GetItemID(node As TreeNode) As String
      Dim text As String = Nothing
      If node.Contains("item") Then
        text = node.GetString("item")
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
      End If
      Return text
    End Function

    <Extension>
    Friend Function GetPermissions(node As TreeNode, ctx As Context, mask As Integer?, maskTerm As Term, Optional name As String = "Permissions") As Integer?
      Dim csv As String

      ' A supplied term replaces the mask, and without one the mask passes through unchanged,
      ' including Nothing; name is used only in error messages.
      If maskTerm Is Nothing Then
        Return mask
      Else
        csv = maskTerm.GetString(ctx)
        If String.IsNullOrWhiteSpace(csv) Then Throw New RuleException(node, "{0} term must have a value.", name)
        ' CInt yields the enum's underlying integer value.
        Return CInt(ParsePermissions(node, csv, name))
      End If
    End Function

    <Extension()>
    Friend Function ParsePermissions(node As TreeNode, csv As String, name As String) As EntitySecurity.Permissions
      Dim value = EntitySecurity.Permissions.None
      ' When the text does not parse, the error lists every allowed Permissions name.
      If Not csv.TryParse(value) Then Throw New RuleException(node, "{0} must be {1}", name, RuleException.GetEnumNames(Of EntitySecurity.Permissions)())
      Return value
    End Function

    Private Enum ValueState
      Current
      Previous
    End Enum

    <Extension>
    Friend Function UseOldValue(node As TreeNode) As Boolean
      ' An explicit "old" entry takes precedence over "state"; with neither entry the result is
      ' False, since "state" defaults to Current.
      If node.Contains("old") Then Return node.GetBoolean("old")
      Return node.GetEnum(Of ValueState)("state", ValueState.Current) = ValueState.Previous
    End Function

  End Module

End Namespace
