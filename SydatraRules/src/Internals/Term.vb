' Defines the contract every script value implements: it is tied to its parsed TreeNode and
' keyword, and it reads, compares or assigns its value against a Context at run time.
Namespace Internals

  Public Interface Term

    ReadOnly Property Node As TreeNode
    ReadOnly Property Keyword As String

    Sub AssignTo(ByVal ctx As Context, ByVal that As Term)

    ''' <summary>
    ''' Returns Integer?, so a comparison can report no result as well as an ordering.
    ''' </summary>
    Function CompareTo(ByVal ctx As Context, ByVal that As Term, ByVal ignoreCase As Boolean) As Integer?
    Function GetDataType(ByVal ctx As Context) As DataType

    Function GetBoolean(ByVal ctx As Context) As Boolean?
    Function GetDate(ByVal ctx As Context) As Date?
    Function GetDecimal(ByVal ctx As Context) As Decimal?
    Function GetInteger(ByVal ctx As Context) As Integer?
    Function GetLong(ByVal ctx As Context) As Long?
    Function GetString(ByVal ctx As Context) As String

    Function GetValue(ByVal ctx As Context) As Object
    Function HasValue(ByVal ctx As Context) As Boolean

  End Interface

End Namespace
