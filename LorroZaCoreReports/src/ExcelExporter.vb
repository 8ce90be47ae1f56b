Imports System.IO
Imports Aspose.Cells

''' <summary>
''' Holds one workbook at a time; the format to write is chosen on each save.
''' </summary>
Friend NotInheritable Class ExcelExporter

#Region " Public Properties "

    Private _book As Workbook

    ''' <summary>
    ''' Created empty on first read, so a workbook can be built without any template.
    ''' </summary>
    Public Property Workbook As Workbook
        Get
            If _book Is Nothing Then
                _book = New Workbook()
            End If

            Return _book
        End Get
        Private Set(ByVal value As Workbook)
            _book = value
        End Set
    End Property

    Public ReadOnly Property Worksheets As WorksheetCollection
        Get
            Return Workbook.Worksheets
        End Get
    End Property

#End Region

#Region " Methods "

    Friend Sub Load(ByVal stream As Stream)
        Workbook = New Workbook(stream)
    End Sub

    Friend Sub Save(ByVal filePath As String, ByVal format As SaveFormat)
        Workbook.Save(filePath, format)
    End Sub

    Friend Function ToStream(ByVal format As SaveFormat) As MemoryStream
        Dim stream As New MemoryStream()
        Workbook.Save(stream, format)
        ' Rewound so the caller reads from the start.
        stream.Seek(0, SeekOrigin.Begin)
        Return stream
    End Function

#End Region

End Class
