Imports System.Web.SessionState
Imports Sydatra.Client.Serialization
Imports Sydatra.Client.Web.Upload
Imports LorroZa.Client.Shared

Namespace LorroZa
    ''' <summary>
    ''' IRequiresSessionState gives write access to session, so ASP.NET serializes concurrent
    ''' uploads from the same session.
    ''' </summary>
    Public Class Uploads : Inherits UploadHandler : Implements IRequiresSessionState

        Protected Overrides Sub OnBeginProcessRequest()
            'set the path where you want the uploaded file to post to
            Try
                FileUploadPhysicalPath = ClientEnvironment.UploadsDirectory
            Catch ex As EnvironmentException
                ' The environment's own message is passed through. Any other failure gets a
                ' generic message, so exception details are not sent to the client.
                WriteErrorResponse(ex.Message, 0, True)
            Catch ex As Exception
                WriteErrorResponse("Upload could not be completed. Contact your system administrator.", 0, True)
            End Try

            ' Int32.MaxValue (about 2 GB) lifts the handler's own size cap.
            MaxUploadSize = Int32.MaxValue
        End Sub

        Protected Overrides Sub OnUploadCompleted(sender As Object, e As UploadCompletedEventArgs)
            MyBase.OnUploadCompleted(sender, e)

            ' Write out the uploaded file name as well as the UniqueID so the client can associate the upload
            ' back to the control.
            WriteUploadCompletedMessage(JsonNet.Encode(New With {
                    .name = e.FileName,
                .uid = e.UniqueID
            }))

            'Clean stale uploaded files
            UploadsDirectory.Clean()
        End Sub
    End Class
End Namespace
