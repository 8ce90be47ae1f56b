Imports System.IO
Imports System.Text

Namespace CLI

    ''' <summary>
    ''' Represents a properties file parser
    ''' </summary>
    Public NotInheritable Class Properties

        ' Backing key-value map
        Private ReadOnly Map As Dictionary(Of String, String)

        ''' <summary>
        ''' Gets or sets the value associated with the specified key
        ''' </summary>
        ''' <param name="key">The property key.</param>
        Default Public Property Item(key As String) As String
            Get
                ' A missing key yields Nothing, because GetString is called without a default.
                Return GetString(key)
            End Get
            Set(value As String)
                ' Assigning Nothing or a blank string removes the key instead of storing it.
                SetString(key, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the value associated with the specified key.
        ''' </summary>
        ''' <param name="key">The property key.</param>
        ''' <param name="def">The default value returned if the key is missing.</param>
        Default Public ReadOnly Property Item(key As String, def As String) As String
            Get
                Return GetString(key, def)
            End Get
        End Property

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Properties"/> class
        ''' </summary>
        Public Sub New()
            ' Uses the default comparer, so keys are case-sensitive: "Port" and "port" are
            ' separate entries.
            Map = New Dictionary(Of String, String)()
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Properties"/> class
        ''' </summary>
        ''' <param name="path">The path to the properties file.</param>
        Public Sub New(path As String)
            Map = New Dictionary(Of String, String)()
            ' Load returns silently when the file does not exist, so this constructor then yields
            ' an empty set.
            Load(path)
        End Sub

        ''' <summary>
        ''' Gets a boolean or the default
        ''' </summary>
        ''' <param name="key">The property key.</param>
        ''' <param name="def">The default value returned if the key is missing.</param>
        ''' <returns>The value associated with the key or default.</returns>
        Public Function GetBoolean(key As String, Optional def As Boolean? = Nothing) As Boolean
            ' A blank value is never stored, so "present" always means a non-blank string. A text
            ' that CBool cannot convert throws InvalidCastException.
            Dim output As String = Nothing
            If def.HasValue Then
                output = GetString(key)
                If output Is Nothing Then
                    Return CBool(def)
                End If
            Else
                ' Without a default, a missing key reaches CBool as Nothing instead of being
                ' reported as missing.
                output = GetString(key)
            End If
            Return CBool(output)
        End Function

        ''' <summary>
        ''' Gets a date/time or the default
        ''' </summary>
        ''' <param name="key">The property key.</param>
        ''' <param name="def">The default value returned if the key is missing.</param>
        ''' <returns>The value associated with the key or default.</returns>
        Public Function GetDate(key As String, Optional def As Date? = Nothing) As Date
            Dim output As String = Nothing
            If def.HasValue Then
                output = GetString(key)
                If output Is Nothing Then
                    Return CDate(def)
                End If
            Else
                ' CDate parses using the current culture, so a file written under one culture may
                ' not read back under another.
                output = GetString(key)
            End If
            Return CDate(output)
        End Function

        ''' <summary>
        ''' Gets a decimal number or the default
        ''' </summary>
        ''' <param name="key">The property key.</param>
        ''' <param name="def">The default value returned if the key is missing.</param>
        ''' <returns>The value associated with the key or default.</returns>
        Public Function GetDecimal(key As String, Optional def As Decimal? = Nothing) As Decimal
            Dim output As String = Nothing
            If def.HasValue Then
                output = GetString(key)
                If output Is Nothing Then
                    Return CDec(def)
                End If
            Else
                output = GetString(key)
            End If
            ' CDec parses using the current culture, so the decimal separator in the file must
            ' match it.
            Return CDec(output)
        End Function

        ''' <summary>
        ''' Gets an integer or the default
        ''' </summary>
        ''' <param name="key">The property key.</param>
        ''' <param name="def">The default value returned if the key is missing.</param>
        ''' <returns>The value associated with the key or default.</returns>
        Public Function GetInteger(key As String, Optional def As Integer? = Nothing) As Integer
            Dim output As String = Nothing
            If def.HasValue Then
                output = GetString(key)
                If output Is Nothing Then
                    Return CInt(def)
                End If
            Else
                output = GetString(key)
            End If
            ' Without a default, a missing key reaches CInt as Nothing instead of being reported
            ' as missing.
            Return CInt(output)
        End Function

        ''' <summary>
        ''' Gets a long integer or the default
        ''' </summary>
        ''' <param name="key">The property key.</param>
        ''' <param name="def">The default value returned if the key is missing.</param>
        ''' <returns>The value associated with the key or default.</returns>
        Public Function GetLong(key As String, Optional def As Long? = Nothing) As Long
            Dim output As String = Nothing
            If def.HasValue Then
                output = GetString(key)
                If output Is Nothing Then
                    Return CLng(def)
                End If
            Else
                output = GetString(key)
            End If
            Return CLng(output)
        End Function

        ''' <summary>
        ''' Gets a string or the default
        ''' </summary>
        ''' <param name="key">The property key.</param>
        ''' <param name="def">The default value returned if the key is missing.</param>
        ''' <returns>The value associated with the key or default.</returns>
        Public Function GetString(key As String, Optional def As String = Nothing) As String
            Dim output As String = Nothing
            ' The default is returned only for an absent key. Stored values are never blank.
            If Not Map.TryGetValue(key, output) Then
                Return def
            End If
            Return output
        End Function

        ''' <summary>
        ''' Sets a boolean value
        ''' </summary>
        ''' <param name="key">The property key.</param>
        ''' <param name="value">The value to set.</param>
        Public Sub SetBoolean(key As String, value As Boolean)
            SetString(key, value)
        End Sub

        ''' <summary>
        ''' Sets a date value
        ''' </summary>
        ''' <param name="key">The property key.</param>
        ''' <param name="value">The value to set.</param>
        Public Sub SetDate(key As String, value As Date)
            ' The date is converted to text implicitly; GetDate reads it back with CDate, so both
            ' conversions must agree on format.
            SetString(key, value)
        End Sub

        ''' <summary>
        ''' Sets a decimal number value
        ''' </summary>
        ''' <param name="key">The property key.</param>
        ''' <param name="value">The value to set.</param>
        Public Sub SetDecimal(key As String, value As Decimal)
            SetString(key, value)
        End Sub

        ''' <summary>
        ''' Sets an integer value
        ''' </summary>
        ''' <param name="key">The property key.</param>
        ''' <param name="value">The value to set.</param>
        Public Sub SetInteger(key As String, value As Integer)
            SetString(key, value)
        End Sub

        ''' <summary>
        ''' Sets a long integer value
        ''' </summary>
        ''' <param name="key">The property key.</param>
        ''' <param name="value">The value to set.</param>
        Public Sub SetLong(key As String, value As Long)
            SetString(key, value)
        End Sub

        ''' <summary>
        ''' Sets a string value
        ''' </summary>
        ''' <param name="key">The property key.</param>
        ''' <param name="value">The value to set.</param>
        ''' <exception cref="ArgumentNullException">If the key is <see langword="null"/> then this
        ''' exception is thrown</exception>
        Public Sub SetString(key As String, value As String)
            ' A key that is empty or all spaces is rejected with ArgumentNullException, not only a
            ' Nothing key.
            If String.IsNullOrWhiteSpace(key) Then
                Throw New ArgumentNullException(NameOf(key))
            End If
            ' Storing a blank value deletes the entry. An empty string therefore cannot be kept,
            ' and later reads fall back to the default.
            If String.IsNullOrWhiteSpace(value) Then
                Map.Remove(key)
            Else
                Map(key) = value
            End If
        End Sub

        ''' <summary>
        ''' Loads a properties file
        ''' </summary>
        ''' <param name="path">The path to the properties file.</param>
        Public Sub Load(path As String)
            ' A missing file is not an error. Entries already in the map are kept and file entries
            ' are merged over them.
            If Not File.Exists(path) Then
                Return
            End If
            For Each line As String In File.ReadAllLines(path)

                ' Skip empty lines
                If String.IsNullOrWhiteSpace(line) Then
                    Continue For
                End If

                ' Skip comments
                line = line.Trim()
                ' Trimming comes first, so an indented "#" line is still a comment.
                If line.StartsWith("#") Then
                    Continue For
                End If

                ' Parse to key and value
                Dim i As Integer = line.IndexOf("="c)
                If i < 0 Then
                    Continue For
                End If
                Dim k As String = line.Substring(0, i).Trim()
                If String.IsNullOrWhiteSpace(k) Then
                    Continue For
                End If
                ' Surrounding spaces of the value are dropped, which also removes the spaces Save
                ' writes around " = ".
                Dim v As String = line.Substring(i + 1).Trim()

                ' Append to set
                SetString(Uri.UnescapeDataString(k), v)
            Next
        End Sub

        ''' <summary>
        ''' Saves a properties file
        ''' </summary>
        ''' <param name="path">The path to the properties file.</param>
        Public Sub Save(path As String)
            Dim sb As New StringBuilder()
            ' The whole map is written in dictionary order. Comments and ignored lines from a
            ' loaded file are not kept.
            For Each p As KeyValuePair(Of String, String) In Map
                ' The key is escaped so an "=" or space in it survives the split in Load: "a=b"
                ' becomes "a%3Db" and "my key" becomes "my%20key".
                sb.Append(Uri.EscapeDataString(p.Key))
                sb.Append(" = ")
                sb.AppendLine(p.Value)
            Next
            File.WriteAllText(path, sb.ToString())
        End Sub

    End Class

End Namespace
