' Defines the contract for list-valued terms: whole-list edits (add, remove, clear, reverse,
' sort), searches, iteration, and typed reads and writes of single items by index. Most members
' take a Context, so an implementation can resolve terms against it rather than hold that state
' itself.
Namespace Internals

  Friend Interface ListTerm
    Inherits Term

    Sub Add(ctx As Context, that As Term)
    Sub Append(dsv As String, sep As String)
    Sub Clear()
    Sub Remove(ctx As Context, that As Term)
    Sub RemoveAt(ctx As Context, index As Integer)
    Sub Reverse()
    Sub Sort(order As IterateOrder)
    Sub Undefine(ctx As Context)

    Function Contains(ctx As Context, that As Term) As Boolean
    ''' <summary>
    ''' The last flag picks whether the first or the last match's index is returned.
    ''' </summary>
    Function IndexOf(ctx As Context, that As Term, last As Boolean) As Integer
    ''' <summary>
    ''' The order is nullable, so callers may iterate without naming an ordering; reverse is a
    ''' separate switch.
    ''' </summary>
    Function Iterate(ctx As Context, order As IterateOrder?, reverse As Boolean) As IEnumerable(Of Term)

    ''' <summary>
    ''' The per-index members below let callers address one item without enumerating the list
    ''' through Iterate.
    ''' </summary>
    Sub AssignItemTo(ctx As Context, index As Integer, that As Term)
    Function CompareItemTo(ctx As Context, index As Integer, that As Term, ignoreCase As Boolean) As Integer
    Function GetBooleanItem(ctx As Context, index As Integer) As Boolean
    Function GetDateItem(ctx As Context, index As Integer) As Date
    Function GetDecimalItem(ctx As Context, index As Integer) As Decimal
    Function GetIntegerItem(ctx As Context, index As Integer) As Integer
    Function GetLongItem(ctx As Context, index As Integer) As Long
    Function GetStringItem(ctx As Context, index As Integer) As String
    Function GetItemValue(ctx As Context, index As Integer) As Object
    Function ItemHasValue(ctx As Context, index As Integer) As Boolean

  End Interface

End Namespace
