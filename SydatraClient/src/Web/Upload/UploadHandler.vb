Imports System.IO
Imports Sydatra.Client.Serialization

Namespace Web.Upload

    ''' <summary>
    ''' An HTTP handler that stores the files posted to it in FileUploadPhysicalPath, each under a
    ''' new unique id with the file's extension, and tells the subclass of each (OnUploadCompleted).
    ''' The subclass sets the folder and size limit in OnBeginProcessRequest; an error response
    ''' that ends the request stops it before any file is stored.
    ''' </summary>
    Public MustInherit Class UploadHandler
        Implements IHttpHandler

        Private _ended As Boolean

        Protected Property Context As HttpContext
        Protected Property FileUploadPhysicalPath As String
        ''' <summary>Largest file accepted, in bytes.</summary>
        Protected Property MaxUploadSize As Long = 4 * 1024 * 1024

        Public Overridable ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return False
            End Get
        End Property

        Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
            Me.Context = context
            _ended = False

            OnBeginProcessRequest()
            If _ended Then Exit Sub

            For i = 0 To context.Request.Files.Count - 1
                Dim file = context.Request.Files(i)
                Dim fileName = Path.GetFileName(file.FileName)
                If file.ContentLength > MaxUploadSize Then
                    WriteErrorResponse($"{fileName} is larger than the largest upload allowed ({MaxUploadSize} bytes).", 0, True)
                    Exit Sub
                End If

                Directory.CreateDirectory(FileUploadPhysicalPath)
                Dim uniqueId = Guid.NewGuid().ToString("N")
                Dim physicalPath = Path.Combine(FileUploadPhysicalPath, uniqueId & Path.GetExtension(fileName))
                file.SaveAs(physicalPath)

                OnUploadCompleted(Me, New UploadCompletedEventArgs(fileName, uniqueId, physicalPath))
            Next
        End Sub

        Protected Overridable Sub OnBeginProcessRequest()
        End Sub

        Protected Overridable Sub OnUploadCompleted(sender As Object, e As UploadCompletedEventArgs)
        End Sub

        ''' <summary>
        ''' Answers the error as JSON ({"error": message, "code": code}) with status 500;
        ''' endResponse stops the request's processing.
        ''' </summary>
        Protected Sub WriteErrorResponse(message As String, code As Integer, endResponse As Boolean)
            Context.Response.StatusCode = 500
            Context.Response.ContentType = "application/json"
            Context.Response.Write(JsonNet.Encode(New With {.error = message, .code = code}))
            If endResponse Then _ended = True
        End Sub

        Protected Sub WriteUploadCompletedMessage(message As String)
            Context.Response.ContentType = "application/json"
            Context.Response.Write(message)
        End Sub

    End Class

    Public Class UploadCompletedEventArgs
        Inherits EventArgs

        Public Sub New(fileName As String, uniqueId As String, physicalPath As String)
            Me.FileName = fileName
            Me.UniqueID = uniqueId
            Me.PhysicalPath = physicalPath
        End Sub

        ''' <summary>The file's name as posted.</summary>
        Public ReadOnly Property FileName As String
        ''' <summary>The id that the file is stored under.</summary>
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property PhysicalPath As String

    End Class

End Namespace
