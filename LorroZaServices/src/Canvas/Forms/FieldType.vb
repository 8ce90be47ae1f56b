' Holds lowercase string identifiers, one for each kind of form field; the private constructor
' leaves the class as a holder of shared constants only.
Namespace Canvas.Forms

  ''' <summary>
  ''' Represents an identifier a specific type of field.
  ''' </summary>
  ''' 
  Public NotInheritable Class FieldType

#Region " Shared "

    Public Const [Boolean] As String = "boolean"

    Public Const [DateTime] As String = "datetime"

    Public Const [Decimal] As String = "decimal"

    Public Const [Int32] As String = "int32"

    Public Const [Int64] As String = "int64"

    Public Const [String] As String = "string"

    ''' <summary>
    ''' Values do not repeat the member names, so MultiSelect is stored as multi and SingleSelect as
    ''' single.
    ''' </summary>
    Public Const [MultiSelect] As String = "multi"

    Public Const [SingleSelect] As String = "single"

    Public Const [EntityReference] As String = "entity"

    ''' <summary>
    ''' The Entity-prefixed members map to bare words such as icon and name, without any entity
    ''' prefix.
    ''' </summary>
    Public Const [EntityIcon] As String = "icon"

    Public Const [EntityName] As String = "name"

    Public Const [EntityDescription] As String = "description"

    Public Const [EntityParent] As String = "parent"

    Public Const [EntityProcess] As String = "process"

    Public Const [UserReference] As String = "user"

#End Region

#Region " Constructors "

    ''' <summary>
    ''' This class cannot be instantiated.
    ''' </summary>
    ''' 
    Private Sub New()

    End Sub

#End Region

  End Class

End Namespace
