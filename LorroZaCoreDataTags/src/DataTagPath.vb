' Tracks one step of walking a DataTagURL. Each path holds the session, the URL, the starting
' EntID and RowID, and the current key, plus an optional value, depth or custom ID parsed out of
' that key. Creating a path reads the next key from the URL, and GetNext or GetNextKey move
' further along it. PeekNextKey builds a throwaway copy from URL.Peek, so this path's own key
' stays unchanged. Entity carries over from step to step, so later keys can be resolved against an
' entity found earlier.
Imports System.Web

''' <summary>Represents the current context in searching for an object based on a <see cref="DataTagURL"></see></summary>
Public NotInheritable Class DataTagPath

    Private _entity As EntityBase
    Public Property Entity As EntityBase
        Get
            Return _entity
        End Get
        Friend Set(value As EntityBase)
            _entity = value
        End Set
    End Property

    Private _key As String
    Public Property Key As String
        Get
            Return _key
        End Get
        Friend Set(value As String)
            _key = value
        End Set
    End Property

    Private _value As String
    Public Property Value As String
        Get
            Return _value
        End Get
        Friend Set(value As String)
            _value = value
        End Set
    End Property

    Private _Session As DataTagSession
    Public ReadOnly Property Session As DataTagSession
        Get
            Return _Session
        End Get
    End Property

    Private _URL As DataTagURL
    Public ReadOnly Property URL As DataTagURL
        Get
            Return _URL
        End Get
    End Property

    Private _EntID As Integer?
    Public ReadOnly Property EntID As Integer?
        Get
            Return _EntID
        End Get
    End Property

    Private _RowID As Integer
    Public ReadOnly Property RowID As Integer
        Get
            Return _RowID
        End Get
    End Property

    Private _CustomID As String
    Public ReadOnly Property CustomID As String
        Get
            Return _CustomID
        End Get
    End Property

    Private _Depth As Integer
    Public ReadOnly Property Depth As Integer
        Get
            Return _Depth
        End Get
    End Property

    Friend Sub New(session As DataTagSession, url As DataTagURL, entID As Integer?, rowID As Integer)
        _Session = session
        _URL = url
        _EntID = entID
        _RowID = rowID
        ' Order matters: depth and custom ID are stripped before the value. "a=b^2" ends with Key
        ' "a", Value "b" and Depth 2, while "a^2=b" ends with Key "a" and CustomID "2=b", because
        ' everything after ^ is taken as depth text.
        GetNextKey() 'initialize
        InitDepth()
        InitValue()
    End Sub

    ''' <summary>
    ''' Depth, CustomID and Value are not copied but reparsed from the new key, so each step starts
    ''' without them.
    ''' </summary>
    Private Sub New(that As DataTagPath, peek As Boolean)
        _Session = that.Session
        _URL = that.URL
        _EntID = that.EntID
        _RowID = that.RowID
        Me.Entity = that.Entity

        If (peek) Then
            Me.Key = that.URL.Peek()
        Else
            GetNextKey() 'initialize
        End If

        InitDepth()
        InitValue()
    End Sub

    Public Function GetNext() As DataTagPath
        Return New DataTagPath(Me, False)
    End Function

    Public Function GetNextKey() As String
        Me.Key = Me.URL.GetNext()
        ' A URL with no segments left gives an InvalidPath error rather than a null key.
        If (Me.Key Is Nothing) Then Throw New DataTagException(DataTagError.InvalidPath, Me.URL, "Incomplete path!")
        Return Me.Key
    End Function

    Public Function HasNext() As Boolean
        Return Me.URL.HasNext()
    End Function

    Friend Function PeekNextKey() As String
        ' The copy goes through the same ^ and = parsing, so the peeked key comes back without
        ' those suffixes.
        Return New DataTagPath(Me, True).Key
    End Function

    Private Sub InitDepth()
        Dim index As Integer = Me.Key.IndexOf("^"c)
        If (index < 0) Then Exit Sub

        Dim str As String = Me.Key.Substring(index + 1).Trim()

        ' A bare trailing ^ means depth 1, and "x^3" gives depth 3. Non-numeric text becomes
        ' CustomID with depth 0, since a failed TryParse leaves val at 0, and a negative number
        ' raises InvalidDepth.
        If (str.Length = 0) Then
            _Depth = 1
        Else
            Dim val As Integer = 0
            If (Not Integer.TryParse(str, val)) Then
                _CustomID = str
            ElseIf (val < 0) Then
                Throw New DataTagException(DataTagError.InvalidDepth, Me.URL, "Invalid depth: {0}", val)
            End If
            _Depth = val
        End If

        Me.Key = Me.Key.Substring(0, index).Trim()
        ' A key that was only a suffix, such as "^2" here or "=5" in InitValue, falls back to "~".
        If (Me.Key.Length = 0) Then Me.Key = "~"
    End Sub

    Private Sub InitValue()
        Dim index As Integer = Me.Key.IndexOf("="c)
        If (index < 0) Then Exit Sub

        Me.Value = Me.Key.Substring(index + 1).Trim()
        Me.Key = Me.Key.Substring(0, index).Trim()
        If (Me.Key.Length = 0) Then Me.Key = "~"
    End Sub

End Class
