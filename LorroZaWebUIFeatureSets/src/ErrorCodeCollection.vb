''' <summary>
''' The error codes that an arbiter's steps report, handed to each feature's OnError.
''' </summary>
Public Class ErrorCodeCollection
    Implements IErrorCodeCollection

    Public ReadOnly Property Items As IList(Of IErrorCode) = New List(Of IErrorCode) Implements IErrorCodeCollection.Items

    Public Function GetError(errorCode As Integer) As IErrorCode Implements IErrorCodeCollection.GetError
        ' Only items of the concrete ErrorCode class are matched, and the first one wins when
        ' codes repeat; any other IErrorCode in Items is never found here or by HasError and
        ' RemoveError.
        Return Items.OfType(Of ErrorCode).FirstOrDefault(Function(e) e.ErrorCode = errorCode)
    End Function

    Public Function HasError(errorCode As Integer) As Boolean Implements IErrorCodeCollection.HasError
        Return GetError(errorCode) IsNot Nothing
    End Function

    Public Function HasErrors() As Boolean Implements IErrorCodeCollection.HasErrors
        ' Counts every item, handled or not and of any IErrorCode type.
        Return Items.Count > 0
    End Function

    Public Sub AddError(errorCode As Integer, errorMessage As String) Implements IErrorCodeCollection.AddError
        Items.Add(New ErrorCode(errorCode, errorMessage))
    End Sub

    Public Sub AddError(errorCode As Integer, errorMessage As String, tags As Dictionary(Of String, Object)) Implements IErrorCodeCollection.AddError
        Items.Add(New ErrorCode(errorCode, errorMessage, tags))
    End Sub

    ''' <summary>
    ''' A failed service call's error, with its code, message and tags.
    ''' </summary>
    Public Sub AddError(serviceError As Sydatra.Services.ServiceError)
        ' A Nothing Tags from the service error leaves the stored code's Tags as Nothing, which
        ' GetErrorByTag skips.
        AddError(serviceError.Code, serviceError.Message, serviceError.Tags)
    End Sub

    Public Function GetErrorByTag(tag As String) As IErrorCode Implements IErrorCodeCollection.GetErrorByTag
        ' Unlike GetError, this searches every IErrorCode and returns the first whose Tags holds
        ' the key.
        Return Items.FirstOrDefault(Function(e) e.Tags IsNot Nothing AndAlso e.Tags.ContainsKey(tag))
    End Function

    Public Sub RemoveError(errorCode As Integer) Implements IErrorCodeCollection.RemoveError
        Dim found = GetError(errorCode)
        ' Removes just the first match; a later code with the same number stays, and an unknown
        ' number does nothing.
        If found IsNot Nothing Then Items.Remove(found)
    End Sub

End Class
