Imports Sydatra.Data

Namespace Personalization

  ''' <summary>
  ''' One user's named list of working-set items (the quick-access and recent-items lists of
  ''' WorkingSetService). The items are stored as XML through ItemsXML.
  ''' </summary>
  Public Class WorkingSet
    Inherits Sydatra.Data.Entities.PersistableBase(Of WorkingSet, Integer)

    Protected Sub New()
      ' Required for persistence services...
    End Sub

    Public Sub New(ByVal userID As Integer, ByVal key As String)
      Me.UserID = userID
      Me.Key = key
    End Sub

    Public Overridable Property UserID As Integer

    Public Overridable Property Key As String

    ''' <summary>
    ''' Created on first access, so Items never returns Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property Items As WorkingSetItemList
      Get
        If _items Is Nothing Then _items = New WorkingSetItemList
        Return _items
      End Get
    End Property
    Private _items As WorkingSetItemList

    ''' <summary>
    ''' Reading serializes Items, so changes to the list are saved with the set.
    ''' </summary>
    Protected Overridable Property ItemsXML As String
      Get
        Return WorkingSetItemList.ToXML(Items)
      End Get
      Set(ByVal value As String)
        _items = WorkingSetItemList.FromXML(value)
      End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when the user has no set under this key.
    ''' </summary>
    Public Overloads Shared Function Load(ByVal userID As Integer, ByVal key As String) As WorkingSet
      Return GetQuery("WorkingSet.Load").SetInt32("uid", userID).SetString("key", key).Result(Of WorkingSet)()
    End Function

  End Class

End Namespace
