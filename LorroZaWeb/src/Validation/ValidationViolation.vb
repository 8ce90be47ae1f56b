Imports System.Web.Mvc

''' <summary>
''' A broken rule on a property of a bound model. With the model given, the key is the model's
''' name in the request's object graph followed by the property name.
''' </summary>
Public Class ValidationViolation

    Public Sub New(propertyName As String, message As String)
        Me.PropertyName = propertyName
        Me.Message = message
    End Sub

    Public Sub New(model As Object, propertyName As String, message As String)
        Me.New(propertyName, message)
        Me.Model = model
    End Sub

    Public ReadOnly Property Model As Object
    Public ReadOnly Property PropertyName As String
    Public ReadOnly Property Message As String
    Public ReadOnly Property Tags As New Dictionary(Of String, Object)

    Public ReadOnly Property Key As String
        Get
            Dim owner = If(Model Is Nothing, Nothing, ObjectGraphContext.FindByInstance(Model))
            If owner Is Nothing OrElse String.IsNullOrEmpty(owner.Key) Then Return If(PropertyName, String.Empty)
            If String.IsNullOrEmpty(PropertyName) Then Return owner.Key
            Return owner.Key & "." & PropertyName
        End Get
    End Property

    Public Sub AddToModelState(modelState As ModelStateDictionary)
        If Not modelState.ContainsKey(Key) OrElse Not modelState(Key).Errors.Any(Function(e) e.ErrorMessage = Message) Then
            modelState.AddModelError(Key, Message)
        End If
    End Sub

End Class
