' Builds a tree of handlers that resolve data-tag paths. Each handler maps keys to child handlers,
' and GetData looks up the path's current key and passes the same path to that child. Register
' wires a child in under every key the child lists in Keys. The generic subclass gives each
' concrete handler one shared instance. The shared helpers format booleans and dates and read user
' fields from the next path segment.
Imports LorroZa.Core.Security

Public MustInherit Class DataTagHandler
    Private _handlers As IDictionary(Of String, DataTagHandler)

    ''' <summary>Gets the handler for the given key</summary>
    ''' <param name="key">The key</param>
    Default Protected Property Handlers(key As String) As DataTagHandler
        Get
            ' The dictionary is created only on first assignment, so a handler with no registered
            ' children returns Nothing for every key instead of failing.
            If (_handlers Is Nothing) Then
                Return Nothing
            Else
                Dim handler As DataTagHandler = Nothing
                _handlers.TryGetValue(key, handler)
                Return handler
            End If
        End Get
        Set(value As DataTagHandler)
            ' Assigning an existing key replaces the earlier handler, so the last Register call to
            ' claim a key wins, and the default comparer makes keys case-sensitive.
            If (_handlers Is Nothing) Then _handlers = New Dictionary(Of String, DataTagHandler)()
            _handlers(key) = value
        End Set
    End Property

    Protected Overridable ReadOnly Property Keys() As IEnumerable(Of String)
        Get
            ' The base lists no keys, so registering a handler that does not override this adds
            ' nothing.
            Return New String() {}
        End Get
    End Property

    Protected Sub New()
    End Sub

    Public Overridable Function GetData(path As DataTagPath) As Object
        ' The child gets the same path, still positioned on this key, and a key with no child
        ' becomes an InvalidPath error.
        Dim child As DataTagHandler = Me.Handlers(path.Key)
        If (child IsNot Nothing) Then Return child.GetData(path)
        Throw UnknownKey(path)
    End Function

    Public Sub Register(handler As DataTagHandler)
        For Each key As String In handler.Keys
            Me.Handlers(key) = handler
        Next
    End Sub

#Region " Formatting Helpers "

    Protected Shared Function FormatBoolean(path As DataTagPath, val As Boolean?, Optional def As String = "Yes,No") As Object
        If (val Is Nothing) Then Return Nothing
        If (path.URL.HasFormat) Then
            Dim format As String = path.URL.Format(def)
            Dim options() = format.Split(","c)
            ' The format must split into exactly two comma parts, with True picking the first:
            ' "On,Off" gives "On" for True. With no format, the raw Boolean is returned and left
            ' for the caller to convert.
            If (options.Length <> 2) Then Throw New DataTagException(DataTagError.InvalidParameter, path.URL, "Invalid format: {0}", format)
            Return If(val.GetValueOrDefault(), options(0), options(1))
        Else
            Return val.Value
        End If
    End Function

    Protected Shared Function FormatDate(path As DataTagPath, val As Date?) As Object
        If (val Is Nothing) Then Return Nothing
        If (path.URL.HasFormat) Then
            ' "MM/dd/yyyy" is passed to Format as the fallback pattern for when the URL has a
            ' format flag without its own pattern text.
            Return val.Value.ToString(path.URL.Format("MM/dd/yyyy"))
        Else
            Return val.Value
        End If
    End Function

#End Region

#Region " User Helpers "

    Protected Shared Function GetUserData(path As DataTagPath, name As String) As Object
        If (String.IsNullOrWhiteSpace(name)) Then Return Nothing

        Dim user As User = User.LoadByName(name)
        ' An unknown user name is returned as-is, so the tag still shows the raw name.
        If (user Is Nothing) Then Return name

        Return GetUserData(path, user)
    End Function

    Protected Shared Function GetUserData(path As DataTagPath, user As User) As Object
        If (user Is Nothing) Then Return Nothing
        ' With no further segment, the display name stands for the whole user. Otherwise the next
        ' key is consumed and picks one field, and any other key raises InvalidPath.
        If (Not path.HasNext()) Then Return user.DisplayName

        Dim key As String = path.GetNextKey()
        Select Case key
            Case "id" : Return user.Id
            Case "name", "account" : Return user.Name
            Case "email", "mail" : Return user.Email
            Case "full.name", "full" : Return user.DisplayName
            Case "first.name", "first" : Return user.FirstName
            Case "last.name", "last" : Return user.LastName
            Case "title" : Return user.Title
            Case "department", "dept" : Return user.Department
            Case "description", "desc" : Return user.Description
            Case "last.login", "login" : Return FormatDate(path, user.LastLogin)
            Case Else : Throw UnknownKey(path)
        End Select
    End Function

#End Region

    Protected Shared Function UnknownKey(path As DataTagPath) As DataTagException
        Return New DataTagException(DataTagError.InvalidPath, path.URL, "Unrecognized key: '{0}'", path.Key)
    End Function

End Class

Public MustInherit Class DataTagHandler(Of T As {DataTagHandler(Of T), New})
    Inherits DataTagHandler

    ''' <summary>
    ''' Each closed generic type has its own shared field, so each T gets a single instance, created
    ''' when that type is initialized and returned by every Instance call.
    ''' </summary>
    Private Shared _Instance As DataTagHandler = New T()
    Public Shared ReadOnly Property Instance As DataTagHandler
        Get
            Return _Instance
        End Get
    End Property

    Protected Sub New()
    End Sub

End Class
