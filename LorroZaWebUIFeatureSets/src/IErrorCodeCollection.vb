' Holds a list of error entries with lookup by code or tag, presence checks and removal by code.
' The two AddError overloads differ only in an optional tag dictionary.
Imports System
Imports System.Collections
Imports System.Collections.Generic

Public Interface IErrorCodeCollection

  ReadOnly Property Items As IList(Of IErrorCode)

  Function GetError(ByVal errorCode As Integer) As IErrorCode
  Function HasError(ByVal errorCode As Integer) As Boolean
  Function HasErrors() As Boolean


  Sub AddError(ByVal errorCode As Integer, ByVal errorMessage As String)
  Sub AddError(ByVal errorCode As Integer, ByVal errorMessage As String, ByVal tags As Dictionary(Of String, Object))
  Function GetErrorByTag(ByVal tag As String) As IErrorCode
  Sub RemoveError(ByVal errorCode As Integer)
End Interface
