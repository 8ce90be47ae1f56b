Imports Sydatra.Core.Internals

Namespace Personalization

  ''' <summary>
  ''' Represents a single item in a favorite list.
  ''' </summary>
  Public Class FavoriteListItem
    Inherits AuditInfoBase(Of FavoriteListItem, Integer)

#Region "Constructors"

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Friend, so items are created through FavoriteListItemCollection.Add, which keeps each entity
    ''' ID at most once per list.
    ''' </summary>
    Friend Sub New(ByVal list As FavoriteList, ByVal entityID As Integer)
      Me.FavoriteList = list
      Me.EntityId = entityID
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the ID of the entity represented by the item.
    ''' </summary>
    ''' <value>
    ''' The ID of the entity represented by the item.
    ''' </value>
    Public Overridable Property EntityId As Integer
      Get
        Return _entityID
      End Get
      Protected Set(value As Integer)
        _entityID = value
      End Set
    End Property
    Private _entityID As Integer

    ''' <summary>
    ''' Gets the <see cref="FavoriteList"/> that contains the item.
    ''' </summary>
    ''' <value>
    ''' The <see cref="FavoriteList"/> that contains the item.
    ''' </value>
    Public Overridable Property FavoriteList As FavoriteList
      Get
        Return _favList
      End Get
      Protected Set(value As FavoriteList)
        _favList = value
      End Set
    End Property
    Private _favList As FavoriteList

#End Region

#Region "Methods"

    Public Overrides Sub Delete()
      ' When the owning collection's Delete returns False, the item is deleted directly through
      ' the base class.
      If Not Me.FavoriteList.Items.Delete(Me) Then MyBase.Delete()
    End Sub

#End Region

  End Class

End Namespace
