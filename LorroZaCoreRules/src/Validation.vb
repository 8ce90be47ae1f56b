' Types for reporting validation problems: FieldType says which part of a definition an error
' concerns. ErrorList gathers Items lazily, so no list is allocated until the first Add.
Namespace Internals

Public NotInheritable Class Validation

  Public Enum FieldType
    Extension
    Context
    Icon
    Name
    Description
    Parent
    Process
    Column
  End Enum

  Public NotInheritable Class ErrorList
    Inherits Lazy(Of List(Of Item))

    Friend Sub New()
      ' False selects non-thread-safe lazy creation, so ErrorList must not be filled from several
      ' threads.
      MyBase.New(False)
    End Sub

    Friend Overloads Sub Add(type As FieldType, message As String)
      Me.Value.Add(New Item(type, message))
    End Sub

    Friend Overloads Sub Add(type As FieldType, message As String, columnID As Integer)
      Me.Value.Add(New Item(type, message, columnID))
    End Sub

    Friend Overloads Sub Add(type As FieldType, message As String, contextID As String)
      Me.Value.Add(New Item(type, message, contextID))
    End Sub

    ''' <summary>
    ''' Only one of ColumnID or ContextID is set, depending on the constructor used, and neither is
    ''' set for a plain message.
    ''' </summary>
    Public NotInheritable Class Item
      Public ReadOnly Property Type As FieldType
      Public ReadOnly Property Message As String
      Public ReadOnly Property ColumnID As Integer?
      Public ReadOnly Property ContextID As String

      Friend Sub New(type As FieldType, message As String)
        Me.Type = type
        Me.Message = message
      End Sub

      Friend Sub New(type As FieldType, message As String, contextID As String)
        Me.New(type, message)
        Me.ContextID = contextID
      End Sub

      Friend Sub New(type As FieldType, message As String, columnID As Integer)
        Me.New(type, message)
        Me.ColumnID = columnID
      End Sub

    End Class

  End Class

End Class

End Namespace
