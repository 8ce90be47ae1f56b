' Wraps an Aspose.Words document for loading a template or stream and saving it as DOCX. The
' shared constructor applies the license file once, before any instance is used. Document is
' created blank on first access unless Load or LoadTemplate has replaced it.
Imports System.Drawing.Imaging
Imports System.IO
Imports Aspose.Words
Imports Aspose.Words.Tables

Friend NotInheritable Class WordExporter

#Region " Public Properties "

    Private _doc As Document

    Public Property Document As Document
        Get
            If _doc Is Nothing Then
                _doc = New Document()
            End If

            Return _doc
        End Get
        Private Set(ByVal value As Document)
            _doc = value
        End Set
    End Property

#End Region

#Region " Constructors "

    Shared Sub New()
        Dim license As New Aspose.Words.License()
        license.SetLicense("Aspose.Words.lic")
    End Sub

    Friend Sub New()

    End Sub

#End Region

#Region " Methods "

    Friend Sub LoadTemplate(ByVal filePath As String)
        Document = New Document(filePath)
    End Sub

    Friend Sub Load(ByVal stream As Stream)
        Document = New Document(stream)
    End Sub

    Friend Sub Save(ByVal filePath As String)
        Document.Save(filePath, SaveFormat.Docx)
    End Sub

    Friend Sub Save(ByVal stream As Stream)
        Document.Save(stream, SaveFormat.Docx)
    End Sub

    Friend Function ToStream() As MemoryStream
        Dim stream As New MemoryStream()
        ' Saving leaves the position at the end. Rewinding to 0 lets the caller read the DOCX from
        ' its start.
        Save(stream)
        stream.Seek(0, SeekOrigin.Begin)
        Return stream
    End Function

#End Region

End Class
