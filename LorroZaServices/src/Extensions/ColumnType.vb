' Holds the string type codes carried in ColumnDTO.TypeID and ColumnTypeDTO.ID.
Namespace Extensions

  Public NotInheritable Class ColumnType

    ''' <summary>
    ''' Brackets let constant names clash with VB keywords and type names.
    ''' </summary>
    Public Const [Boolean] As String = "boolean"
    Public Const DateTime As String = "datetime"
    Public Const [Decimal] As String = "decimal"
    Public Const Int32 As String = "int32"
    Public Const Int64 As String = "int64"
    Public Const [String] As String = "string"

    Public Const MultiSelect As String = "multi"
    Public Const SingleSelect As String = "single"

    Public Const EntityReference As String = "entity"
    Public Const UserReference As String = "user"

    ''' <summary>
    ''' The private constructor stops instances, so the class serves only as a holder of constants.
    ''' </summary>
    Private Sub New()
      MyBase.New
    End Sub

  End Class

End Namespace
