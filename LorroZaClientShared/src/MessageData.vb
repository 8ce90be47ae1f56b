' Holds the icon, tagline, title and text of a message screen and passes them between requests
' through MemoryCache.Default, keyed by ID. The constructors that take texts save the new object
' under a fresh GUID. The constructor that takes an ID reads the object back within ten seconds,
' and falls back to the unhandled-error texts once the entry has expired or was never stored.
Imports System.Runtime.Caching


Public Class MessageData

    ''' <summary>
    ''' A new GUID for each instance serves as the cache key; the ID constructor then overwrites it
    ''' with the key to read.
    ''' </summary>
    Public Property ID As String = Guid.NewGuid.ToString()
    Public Property Icon As String
    Public Property Tagline As String
    Public Property Title As String
    Public Property Message As String
    Public Property ShouldContactSystemAdministrator As Boolean = False


    Public Sub New(messageId As String)
        Me.ID = messageId
        Call LoadData()
    End Sub


    Public Sub New(icon As String, tagline As String, title As String, message As String)
        Me.Icon = icon
        Me.Tagline = tagline
        Me.Title = title
        Me.Message = message
        Call SaveData()
    End Sub

    Public Sub New(icon As String, tagline As String, title As String, message As String, params As String())
        ' Each part is formatted with the same params, so a title "Missing {0}" with params
        ' {"files"} gives "Missing files". A placeholder past the end of the array throws
        ' FormatException.
        Me.New(String.Format(icon, params), String.Format(tagline, params), String.Format(title, params), String.Format(message, params))
    End Sub

    Private ReadOnly Property CachePolicy As CacheItemPolicy
        Get
            Dim policy = New CacheItemPolicy()
            ' Entries expire ten seconds after saving, so the page showing the message has to load
            ' it soon after.
            policy.AbsoluteExpiration = Now.AddSeconds(10)
            Return policy
        End Get
    End Property


    Private ReadOnly Property CachedMessageData As MessageData
        Get
            Return MemoryCache.Default.Get(ID)
        End Get
    End Property

    Private Sub LoadData()
        Dim cached As MessageData = CachedMessageData
        If cached IsNot Nothing Then
            Me.Icon = cached.Icon
            Me.Tagline = cached.Tagline
            Me.Message = cached.Message
            Me.Title = cached.Title
            Me.ShouldContactSystemAdministrator = cached.ShouldContactSystemAdministrator
        Else

            ' With no cached entry, the generic unhandled-error texts are shown and
            ' ShouldContactSystemAdministrator stays False.
            Me.Icon = Web.Resources.MessageScreen.UNHANDLED_ERROR_ICON
            Me.Tagline = Web.Resources.MessageScreen.UNHANDLED_ERROR_TAGLINE
            Me.Title = Web.Resources.MessageScreen.UNHANDLED_ERROR_TITLE
            Me.Message = Web.Resources.MessageScreen.UNHANDLED_ERROR_TEXT
        End If
    End Sub

    Private Sub SaveData()

        ' A fresh GUID normally misses the cache, so the Else branch stores this instance itself
        ' under its ID.
        If CachedMessageData IsNot Nothing Then
            CachedMessageData.Icon = Me.Icon
            CachedMessageData.Tagline = Me.Tagline
            CachedMessageData.Message = Me.Message
            CachedMessageData.Title = Me.Title
            CachedMessageData.ShouldContactSystemAdministrator = Me.ShouldContactSystemAdministrator
        Else
            Dim cacheItem = New CacheItem(ID, Me)
            MemoryCache.Default.Add(cacheItem, CachePolicy)
        End If

    End Sub

End Class
