' Reads and cleans files in the client environment's uploads folder. Each reader joins the given
' file name to that folder path; GetFilePath finds an upload by its ID whatever its extension, and
' Clean deletes files more than a day old.
Imports System.IO
Imports Sydatra.Client.Environment

Public Class UploadsDirectory
    Public Shared Function GetFilePath(ByVal uploadId As String) As String
        ' Returns Nothing when no file matches; if several extensions match, which one comes first
        ' depends on enumeration order.
        Return Directory.EnumerateFiles(ClientEnvironment.UploadsDirectory, $"{uploadId}.*").FirstOrDefault
    End Function
    Public Shared Function GetFileAsFileStream(ByVal fileName As String) As FileStream
        ' Opens an existing file for read-write without sharing and throws if it is missing; the
        ' caller owns the stream and must dispose it.
        Return File.Open(
            Path.Combine(ClientEnvironment.UploadsDirectory, fileName),
            FileMode.Open
        )
    End Function
    Public Shared Function GetFileContent(ByVal fileName As String) As String
        Return File.ReadAllText(
            Path.Combine(ClientEnvironment.UploadsDirectory, fileName)
        )
    End Function
    Public Shared Function GetFileAsByteArray(ByVal fileName As String) As Byte()
        Return File.ReadAllBytes(
            Path.Combine(ClientEnvironment.UploadsDirectory, fileName)
        )
    End Function

    ''' <summary>
    ''' Remove all file older than 24 hours from the uploads directory
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Clean()
        Dim dateNow = DateTime.Now

        ' Cycle through all files in the directory.     
        For Each fileLocation As String In Directory.EnumerateFiles(ClientEnvironment.UploadsDirectory)
            ' Get Creation Date.
            Dim fi As New FileInfo(fileLocation)
            ' Strictly over 24 hours, in local time: a file created 25 hours ago is deleted, while
            ' one created 23 or exactly 24 hours ago stays.
            If dateNow.Subtract(fi.CreationTime).TotalHours > 24 Then
                ' Delete File.     
                fi.Delete()
            End If
        Next fileLocation

    End Sub
End Class
