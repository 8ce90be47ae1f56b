' Parses a data-tag expression shaped like a URI into a debug flag, a path, query parameters and a
' fragment, all in the constructor. Parameters are looked up through arrays of aliases such as
' "fmt" and "format". The path is split on '/' into parts that callers read in order through a
' cursor shared by GetNext, HasNext and Peek. An instance is therefore read forward only once.
Imports System.Collections.Generic

''' <summary>
'''   Encapsulates access to parse parts of the
'''   expression acccording to the URI specification.
''' </summary>
Public NotInheritable Class DataTagURL
  ''' <summary>
  ''' DataTag keeps the raw, untrimmed input for ToString. Parameter keys use the default comparer,
  ''' so they are case-sensitive, and a repeated key keeps its last value.
  ''' </summary>
  Private ReadOnly DataTag As String, Parameters As New Dictionary(Of String, String)
  ''' <summary>
  ''' PartIndex is the cursor position in Parts. Only GetNext advances it, and nothing resets it.
  ''' </summary>
  Private Parts As String(), PartIndex As Integer = 0

  Public ReadOnly Property Path As String
  Public ReadOnly Property Query As String
  Public ReadOnly Property Fragment As String

  Default Public ReadOnly Property HasParameter(key As String) As Boolean
    Get
      Return Parameters.ContainsKey(key)
    End Get
  End Property
  Default Public ReadOnly Property HasParameter(keys As String()) As Boolean
    Get
      For Each key In keys
        If HasParameter(key) Then Return True
      Next
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Returns def both when the key is absent and when it was given as a bare flag, whose stored
  ''' value is Nothing.
  ''' </summary>
  Public ReadOnly Property Parameter(key As String, Optional def As String = Nothing) As String
    Get
      Dim value As String = Nothing
      If Parameters.TryGetValue(key, value) Then Return If(value, def)
      Return def
    End Get
  End Property
  ''' <summary>
  ''' The first alias present decides the result. If that alias is a bare flag, def is returned even
  ''' when a later alias has a value.
  ''' </summary>
  Public ReadOnly Property Parameter(keys As String(), Optional def As String = Nothing) As String
    Get
      Dim value As String
      For Each key In keys
        value = Nothing
        If Parameters.TryGetValue(key, value) Then Return If(value, def)
      Next
      Return def
    End Get
  End Property

  Public ReadOnly Property IsDebugEnabled As Boolean

  Friend ReadOnly Property Encoding As String
    Get
      Return Parameter({"enc", "encoding"})
    End Get
  End Property
  Friend ReadOnly Property Format(Optional def As String = Nothing) As String
    Get
      Return Parameter({"fmt", "format"}, def)
    End Get
  End Property
  Friend ReadOnly Property Ignore As String
    Get
      Return Parameter({"ie", "ignore"})
    End Get
  End Property
  Friend ReadOnly Property NullValue As String
    Get
      Return Parameter({"nv", "null"})
    End Get
  End Property

  Friend ReadOnly Property HasEncoding As Boolean
    Get
      Return HasParameter({"enc", "encoding"})
    End Get
  End Property
  Friend ReadOnly Property HasFormat As Boolean
    Get
      Return HasParameter({"fmt", "format"})
    End Get
  End Property
  Friend ReadOnly Property HasIgnore As Boolean
    Get
      Return HasParameter({"ie", "ignore"})
    End Get
  End Property
  Friend ReadOnly Property HasNullValue As Boolean
    Get
      Return HasParameter({"nv", "null"})
    End Get
  End Property

  Public ReadOnly Property Keys As IEnumerable(Of String)
    Get
      Return Parameters.Keys
    End Get
  End Property

  Friend ReadOnly Property Part(index As Integer) As String
    Get
      Return Parts(index).Trim
    End Get
  End Property
  Friend ReadOnly Property PartCount As Integer
    Get
      Return Parts.Length
    End Get
  End Property


  ''' <summary>
  '''   Creates a new instance from the expression string.
  ''' </summary>
  ''' <param name="tag">The datatag content.</param>
  Public Sub New(tag As String)
    If tag Is Nothing Then Throw New ArgumentNullException(NameOf(tag))

    DataTag = tag

    Dim value As String = tag.Trim
    ' A leading "!" turns on debug mode and is removed before any further parsing.
    If value.StartsWith("!") Then
      _IsDebugEnabled = True
      value = value.Substring(1)
    End If

    ' The last '#' starts the fragment, so any earlier '#' stays in the path or query.
    Dim index As Integer = value.LastIndexOf("#"c)
    If index >= 0 Then
      _Fragment = value.Substring(index + 1)
      value = value.Substring(0, index)
    End If

    ' Only the first '?' separates the path from the query. Later '?' characters belong to the
    ' query.
    index = value.IndexOf("?"c)
    If index < 0 Then
      _Path = value
    Else
      _Path = value.Substring(0, index)
      _Query = value.Substring(index + 1)

      Dim q As String = Query
      ' Each pass takes one parameter off the front of q. It compares the first '&' with the first
      ' '=' to tell a bare flag from a key=value pair.
      Do While q?.Length > 0
        Dim key As String = Nothing, val As String = Nothing
        Dim pos As Integer = q.IndexOf("&"c)
        Dim eq As Integer = q.IndexOf("="c)
        If pos < 0 Then
          If eq < 0 Then
            key = q
          Else
            key = q.Substring(0, eq)
            val = q.Substring(eq + 1)
            If val.StartsWith("{") AndAlso Not val.EndsWith("}") Then
              Throw New DataTagException(DataTagError.InvalidParameter, Me, "Closing brace is required.")
            End If
          End If
          q = Nothing
        ElseIf eq < 0 Then
          key = q.Substring(0, pos)
          q = q.Substring(pos + 1)
        ElseIf pos < eq Then
          key = q.Substring(0, pos)
          q = q.Substring(pos + 1)
        Else
          key = q.Substring(0, eq)
          q = q.Substring(eq + 1)
          ' A braced value runs to the first '}' and may contain '&'. For example, "a={x&y}&b=2"
          ' yields a="{x&y}", and then "b=2" is parsed on the next pass.
          If q.StartsWith("{") Then
            Dim ix As Integer = q.IndexOf("}"c)
            If ix < 0 Then
              Throw New DataTagException(DataTagError.InvalidParameter, Me, "Closing brace is required.")
            Else
              val = q.Substring(0, ix + 1)
              q = q.Substring(ix + 1)
              If q.StartsWith("&") Then
                q = q.Substring(1)
              End If
            End If
          Else
            pos = q.IndexOf("&"c)
            val = q.Substring(0, pos)
            q = q.Substring(pos + 1)
          End If
        End If

        ' An empty or whitespace key, as in "?=1" or "?a&&b", is rejected.
        If String.IsNullOrWhiteSpace(key) Then
          Throw New DataTagException(DataTagError.InvalidParameter, Me, "Missing parameter name.")
        Else
          Parameters(key) = val
        End If
      Loop
    End If

    ' Splitting "a/b" gives two parts. An empty path still gives one empty part.
    Me.Parts = Me.Path.Split("/"c)
  End Sub

  Public Overrides Function ToString() As String
    Return DataTag
  End Function

  Friend Function GetNext() As String
    If Not HasNext() Then Return Nothing
    Dim value As String = Part(PartIndex)
    PartIndex += 1
    Return value
  End Function
  Friend Function HasNext() As Boolean
    Return PartIndex < PartCount
  End Function
  ''' <summary>
  ''' Peek does not check bounds, so callers must test HasNext first.
  ''' </summary>
  Friend Function Peek() As String
    Return Part(PartIndex)
  End Function

  Friend Function IsIgnored(code As Integer) As Boolean
    If Not HasIgnore Then Return False
    ' A bare "ie" flag ignores every code.
    If Ignore Is Nothing Then Return True

    Dim split As String() = Ignore.Split(","c)
    ' For "ie=404,500", IsIgnored(404) is True. Integer.Parse throws on a non-numeric entry.
    Dim values = New HashSet(Of Integer)(From c In split Select Integer.Parse(c))

    Return values.Contains(code)
  End Function

End Class
