''' <summary>
''' Collects validation errors in a list that is created only on the first Value access, so a run
''' without errors allocates nothing. Each item carries either a column ID or a field type with a
''' context ID.
''' </summary>
Public NotInheritable Class ValidationErrorList

  Inherits System.Lazy(Of Generic.List(Of Item))


  Friend Sub New()
    ' False makes the Lazy initialization not thread-safe, so a single thread should add items.
    MyBase.New(False)
  End Sub


  Friend Sub Add(columnID As Integer, message As String)
    Me.Value.Add(New Item(columnID, message))
  End Sub


  Friend Sub Add(type As ValidationFieldType, contextID As String, message As String)
    Me.Value.Add(New Item(type, contextID, message))
  End Sub


  Public NotInheritable Class Item

    Public ReadOnly Property Type As ValidationFieldType


    Public ReadOnly Property ColumnID As Integer?


    Public ReadOnly Property ContextID As String


    Public ReadOnly Property Message As String


    Friend Sub New(type As ValidationFieldType, contextID As String, message As String)

      Me.Type = type
      Me.ContextID = contextID
      Me.Message = message

    End Sub


    Friend Sub New(columnID As Integer, message As String)

      Me.Type = ValidationFieldType.Extension
      Me.ColumnID = columnID
      Me.Message = message

    End Sub

  End Class

End Class
