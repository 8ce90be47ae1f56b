' Represents a script error that carries a key/value Tags dictionary alongside its message.
' Constructors that take a TreeNode, or an explicit id, name and line, record where in the script
' the error arose; constructors that take an inner exception also record that exception's message.
' ToString appends every tag after the standard exception text. Rollup wraps an error from a
' referenced script so that the new exception points at the calling node while its Target tags
' keep the deepest failure's message, script and line.
Imports System.Text

Imports Sydatra.Rules.Internals


Public Class RuleException
  Inherits Exception

  Private Const EXCEPTION_TAG As String = "Exception"
  Public Const SCRIPT_ID As String = "ScriptID"
  Public Const SCRIPT_NAME As String = "ScriptName"
  Public Const SCRIPT_LINE As String = "ScriptLine"
  Private Const TARGET_ERROR As String = "TargetError"
  Private Const TARGET_NAME As String = "TargetName"
  Private Const TARGET_LINE As String = "TargetLine"

  ''' <summary>
  ''' Created eagerly, so the constructors and AddTag can write tags without a null check.
  ''' </summary>
  Private _Tags As New Dictionary(Of String, Object)
  Public ReadOnly Property Tags As Dictionary(Of String, Object)
    Get
      Return _Tags
    End Get
  End Property

  Public Sub New(ByVal message As String)

    MyBase.New(message)

  End Sub

  Public Sub New(ByVal format As String, ByVal ParamArray args() As Object)

    MyBase.New(String.Format(format, args))

  End Sub

  Public Sub New(ByVal innerEx As Exception, ByVal message As String)

    MyBase.New(message, innerEx)
    SetExceptionTag(innerEx)

  End Sub

  Public Sub New(ByVal innerEx As Exception, ByVal format As String, ByVal ParamArray args() As Object)

    MyBase.New(String.Format(format, args), innerEx)
    SetExceptionTag(innerEx)

  End Sub

  Public Sub New(ByVal node As TreeNode, ByVal message As String)

    MyBase.New(message)
    SetScriptTags(node)

  End Sub


  Public Sub New(ByVal node As TreeNode, ByVal format As String, ByVal ParamArray args() As Object)

    MyBase.New(String.Format(format, args))
    SetScriptTags(node)

  End Sub

  Public Sub New(ByVal node As TreeNode, ByVal innerEx As Exception, ByVal message As String)

    MyBase.New(message, innerEx)
    SetScriptTags(node)
    SetExceptionTag(innerEx)

  End Sub


  Public Sub New(ByVal node As TreeNode, ByVal innerEx As Exception, ByVal format As String, ByVal ParamArray args() As Object)

    MyBase.New(String.Format(format, args), innerEx)
    SetScriptTags(node)
    SetExceptionTag(innerEx)

  End Sub

  Friend Sub New(ByVal innerEx As Exception, ByVal id As Guid?, ByVal name As String, ByVal line As Integer?, ByVal message As String)

    MyBase.New(message, innerEx)
    SetScriptTags(id, name, line)

  End Sub

  Friend Sub New(ByVal innerEx As Exception, ByVal id As Guid?, ByVal name As String, ByVal line As Integer?, ByVal format As String, ByVal ParamArray args() As Object)

    MyBase.New(String.Format(format, args), innerEx)
    SetScriptTags(id, name, line)

  End Sub


  Public Function AddTag(ByVal key As String, ByVal value As Guid) As RuleException

    ' Stores the Guid in its string form.
    Return AddTag(key, value.ToString())

  End Function


  ''' <summary>
  ''' Overwrites any existing value for the key and returns this instance, so calls can be chained.
  ''' </summary>
  Public Function AddTag(ByVal key As String, ByVal value As Object) As RuleException

    Tags(key) = value
    Return Me

  End Function

  ''' <summary>
  ''' Joins an enum's names into prose: two names give "A or B", three give "A, B, or C", a single
  ''' name stands alone, and an enum with no members gives an empty string. A non-enum structure
  ''' throws NotSupportedException.
  ''' </summary>
  Public Shared Function GetEnumNames(Of TEnum As Structure)() As String

    If Not GetType(TEnum).IsEnum Then
      Throw New NotSupportedException()
    End If

    Dim names = System.Enum.GetNames(GetType(TEnum))

    Dim sb As New StringBuilder()
    Dim last As Integer = names.Length - 1
    For i = 0 To last
      If i > 0 Then
        If names.Length > 2 Then sb.Append(", ") Else sb.Append(" ")
        If i = last Then sb.Append("or ")
      End If
      sb.Append(names(i))
    Next

    Return sb.ToString()

  End Function

  Public Shared Function Rollup(ByVal inner As RuleException, ByVal node As TreeNode, ByVal target As String) As RuleException

    ' An inner error without a ScriptName tag was not raised against a script location, so it is
    ' simply re-wrapped at this node with its own message.
    If Not inner.Tags.ContainsKey(SCRIPT_NAME) Then Return New RuleException(node, inner, inner.Message)

    Const MSG As String = "Error in target script or one of its references."
    Dim ex = New RuleException(node, inner, MSG)

    'make a note of where the error actually occurred.
    Dim value As Object = Nothing
    ' Target tags already present on inner come from a deeper Rollup and take precedence, so the
    ' innermost failure survives any depth of nesting; otherwise inner itself becomes the target.
    ' Tags.Add cannot collide here, because the new exception only carries script tags and the
    ' Exception tag.
    If inner.Tags.TryGetValue(TARGET_ERROR, value) Then
      ex.Tags.Add(TARGET_ERROR, value)
    Else
      ex.Tags.Add(TARGET_ERROR, inner.Message)
    End If
    If inner.Tags.TryGetValue(TARGET_NAME, value) Then
      ex.Tags.Add(TARGET_NAME, value)
    Else
      ex.Tags.Add(TARGET_NAME, target)
    End If
    ' Falls back to inner's own ScriptLine, and leaves TargetLine out entirely when inner has
    ' neither line tag.
    If inner.Tags.TryGetValue(TARGET_LINE, value) Then
      ex.Tags.Add(TARGET_LINE, value)
    ElseIf inner.Tags.TryGetValue(SCRIPT_LINE, value) Then
      ex.Tags.Add(TARGET_LINE, value)
    End If
    Return ex

  End Function

  Public Overrides Function ToString() As String

    Dim sb As New StringBuilder(MyBase.ToString())

    If Tags IsNot Nothing AndAlso Tags.Count > 0 Then
      For Each pair In Tags
        sb.AppendLine()
        sb.Append(pair.Key).Append(": ").Append(pair.Value)
      Next
    End If

    Return sb.ToString()

  End Function

  Private Sub SetExceptionTag(ByVal ex As Exception)

    Tags(EXCEPTION_TAG) = ex.Message

  End Sub


  Private Sub SetScriptTags(ByVal node As TreeNode)

    ' Dereferences node, so every constructor that takes a TreeNode needs a non-null one.
    SetScriptTags(node.SourceID, node.SourceName, node.SourceLine)

  End Sub

  Private Sub SetScriptTags(ByVal id As Guid?, ByVal name As String, ByVal line As Integer?)

    If id.HasValue Then AddTag(SCRIPT_ID, id.Value)
    ' Writes ScriptName even when name is Nothing, which is the key Rollup checks for; the id and
    ' line are only added when present.
    Tags(SCRIPT_NAME) = name
    If line.HasValue Then Tags(SCRIPT_LINE) = line.Value

  End Sub


End Class
