Imports Sydatra.Core
Imports Sydatra.Core.Internals
Imports NHibernate

Namespace Personalization

  ''' <summary>
  ''' Represents a saved list of favorite records.
  ''' </summary>
  Public Class FavoriteList
    Inherits AuditInfoBase(Of FavoriteList, Integer)

#Region "Constructors"

    ''' <summary>
    ''' The items collection is created here as well, so instances built without a name still have a
    ''' collection.
    ''' </summary>
    Protected Sub New()
      _items = New FavoriteListItemCollection(Me)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="FavoriteList"/> class.
    ''' </summary>
    ''' <param name="name">A <see cref="String"/> containing the name of the list.</param>
    Public Sub New(name As String)
      _items = New FavoriteListItemCollection(Me)
      Me.Name = name
      ' The owner is the current user at creation; Owner has no public setter.
      Me.Owner = Security.User.GetCurrentUser()
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the name of the list.
    ''' </summary>
    ''' <value>
    ''' The name of the list.
    ''' </value>
    Public Overridable Property Name As String
      Get
        Return _name
      End Get
      Set(value As String)
        ' Blank or whitespace-only names throw; stored names are trimmed, e.g. "  Leads " becomes
        ' "Leads".
        If String.IsNullOrWhiteSpace(value) Then
          Throw New ArgumentNullException("Name")
        End If
        _name = value.Trim()
      End Set
    End Property
    Private _name As String

    ''' <summary>
    ''' Gets the <see cref="Security.User"/> who owns the favorite list.
    ''' </summary>
    ''' <value>
    ''' The <see cref="Security.User"/> who owns the favorite list.
    ''' </value>
    Public Overridable Property Owner As Security.User
      Get
        Return _owner
      End Get
      Protected Set(value As Security.User)
        _owner = value
      End Set
    End Property
    Private _owner As Security.User

#End Region

#Region "Entities"

    ''' <summary>
    ''' Gets a collection of <see cref="FavoriteListItem"/> objects representing the individual items contained in the favorite list.
    ''' </summary>
    ''' <value>
    ''' A collection of <see cref="FavoriteListItem"/> objects representing the individual items contained in the favorite list.
    ''' </value>
    Public Overridable Property Items As FavoriteListItemCollection
      Get
        Return _items
      End Get
      Protected Set(value As FavoriteListItemCollection)
        _items = value
      End Set
    End Property
    Private _items As FavoriteListItemCollection

#End Region

#Region "Query"

    ''' <summary>
    ''' Lists the saved favorite lists for a user.
    ''' </summary>
    ''' <param name="usr">The <see cref="Security.User"/>.</param>
    ''' <returns>
    ''' A collection of <see cref="FavoriteList"/> objects representing the favorite lists owned by the specified user.
    ''' </returns>
    Public Shared Function List(usr As Security.User) As IList(Of FavoriteList)

      ' A null user means the current user.
      If (usr Is Nothing) Then usr = Security.User.GetCurrentUser()

      Dim q As IQuery = CurrentSession.GetQuery("FavoriteList.List")
      q.SetInt32("uid", usr.Id)

      Return q.List(Of FavoriteList)()

    End Function

    ''' <summary>
    ''' Runs one query per list, plus a bulk delete for each list that has expired items.
    ''' </summary>
    Public Shared Sub Clean(usr As Security.User)

      For Each li As FavoriteList In List(usr)
        Clean(li.Id)
      Next

    End Sub

    Private Shared Sub Clean(listID As Integer)

      Dim expIDs As IList(Of Integer)

      'query expired item IDs
      Dim q0 As IQuery = CurrentSession.GetQuery("FavoriteList.Clean")
      q0.SetInt32("id", listID)
      expIDs = q0.List(Of Integer)()

      'delete expired items
      If (expIDs.Count > 0) Then
        ' This bulk delete bypasses the Items collection, so already loaded collections still hold
        ' the removed items.
        Dim q1 As IQuery = CurrentSession.GetQuery("FavoriteListItem.Clean")
        q1.SetParameterList("idList", expIDs)
        q1.ExecuteUpdate()
      End If

    End Sub

#End Region

  End Class

End Namespace
