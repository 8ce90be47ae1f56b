''' <summary>
''' Holds an error number, message and tags.
''' </summary>
Public Class ErrorCode
    Implements IErrorCode

    ''' <summary>
    ''' Leaves ErrorCode at 0, ErrorMessage at Nothing and Tags as the empty dictionary created by
    ''' its initializer.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(errorCode As Integer, errorMessage As String)
        Me.ErrorCode = errorCode
        Me.ErrorMessage = errorMessage
    End Sub

    ''' <summary>
    ''' Replaces the initializer's empty Tags with the caller's dictionary, so passing Nothing
    ''' leaves Tags Nothing.
    ''' </summary>
    Public Sub New(errorCode As Integer, errorMessage As String, tags As Dictionary(Of String, Object))
        Me.New(errorCode, errorMessage)
        Me.Tags = tags
    End Sub

    Public Property ErrorCode As Integer Implements IErrorCode.ErrorCode
    Public Property ErrorMessage As String Implements IErrorCode.ErrorMessage
    Public Property Tags As Dictionary(Of String, Object) = New Dictionary(Of String, Object)() Implements IErrorCode.Tags
    Public Property Handled As Boolean Implements IErrorCode.Handled
End Class
