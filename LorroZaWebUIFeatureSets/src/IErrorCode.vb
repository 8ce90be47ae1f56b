' Describes one error: integer code, message, tag dictionary and handled flag.
Imports System
Imports System.Collections.Generic

Public Interface IErrorCode

  Property ErrorCode() As Integer

  Property ErrorMessage() As String

  Property Tags() As Dictionary(Of String, Object)
  Property Handled() As Boolean

End Interface
