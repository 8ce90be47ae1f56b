' Defines the contracts for list-valued terms. IListRef resolves a reference to an IListTerm
' through a Context, or iterates it directly. IListTerm extends Term with item-level access, so a
' list can be read, compared, assigned and edited by index. IterateOrder is the shared direction
' flag for Sort and Iterate.
Namespace Internals

  Friend Interface IUndefinable
    
    ''' <summary>
    ''' Takes the Context, so removing a definition can act on run-time state rather than only on
    ''' the term itself.
    ''' </summary>
    Sub Undefine(ByVal ctx As Context)

  End Interface

  Friend Interface IListRef

    Function GetList(ByVal ctx As Context) As IListTerm
    Function Iterate(ByVal ctx As Context) As IEnumerable(Of Term)

  End Interface

  Friend Interface IListTerm
    Inherits Term
    Inherits IUndefinable

    ReadOnly Property Count As Integer
    ReadOnly Property DataType As DataType
    ReadOnly Property IsContext As Boolean

    Sub Add(ByVal ctx As Context, ByVal that As Term)
    Sub Append(ByVal dsv As String, ByVal sep As String)
    Sub Clear()
    Sub Remove(ByVal ctx As Context, ByVal that As Term)
    Sub RemoveAt(ByVal ctx As Context, ByVal index As Integer)
    Sub Reverse()
    Sub Sort(ByVal order As IterateOrder)

    Function Contains(ByVal ctx As Context, ByVal that As Term) As Boolean
    Function IndexOf(ByVal ctx As Context, ByVal that As Term, ByVal last As Boolean) As Integer
    ''' <summary>
    ''' The order is nullable, so a caller can iterate without asking for a sort, and reverse is a
    ''' separate flag alongside it.
    ''' </summary>
    Function Iterate(ByVal ctx As Context, ByVal order As IterateOrder?, ByVal reverse As Boolean) As IEnumerable(Of Term)

    Sub AssignItemTo(ByVal ctx As Context, ByVal index As Integer, ByVal that As Term)
    ''' <summary>
    ''' Mirrors Term.CompareTo for a single item, including the nullable result.
    ''' </summary>
    Function CompareItemTo(ByVal ctx As Context, ByVal index As Integer, ByVal that As Term, ByVal ignoreCase As Boolean) As Integer?

    ''' <summary>
    ''' Unlike Term's getters, the typed item getters return non-nullable values, and ItemHasValue
    ''' is the per-item counterpart of Term.HasValue.
    ''' </summary>
    Function GetBooleanItem(ByVal ctx As Context, ByVal index As Integer) As Boolean
    Function GetDateItem(ByVal ctx As Context, ByVal index As Integer) As Date
    Function GetDecimalItem(ByVal ctx As Context, ByVal index As Integer) As Decimal
    Function GetIntegerItem(ByVal ctx As Context, ByVal index As Integer) As Integer
    Function GetLongItem(ByVal ctx As Context, ByVal index As Integer) As Long
    Function GetStringItem(ByVal ctx As Context, ByVal index As Integer) As String

    Function GetItemValue(ByVal ctx As Context, ByVal index As Integer) As Object
    Function ItemHasValue(ByVal ctx As Context, ByVal index As Integer) As Boolean

  End Interface

  Friend Enum IterateOrder
    Ascending
    Descending
  End Enum

End Namespace
