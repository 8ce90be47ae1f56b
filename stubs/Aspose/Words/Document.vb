' Stand-in for Aspose.Words (a paid library, not to be had here): the document, its saving and the
' replacing of text by a pattern that the project calls, handing the real work on to NPOI's XWPF (.docx).
Imports System.Text.RegularExpressions
Imports NPOI.XWPF.UserModel

Namespace Aspose.Words

    ''' <summary>The stand-in has nothing to license: setting a licence changes nothing.</summary>
    Public Class License
        Public Sub SetLicense(ByVal path As String)
        End Sub
    End Class

    Public Enum SaveFormat
        Docx
    End Enum

    Public Class Document

        Friend ReadOnly Doc As XWPFDocument

        ''' <summary>A blank document: one empty paragraph.</summary>
        Public Sub New()
            Doc = New XWPFDocument()
            Doc.CreateParagraph()
        End Sub

        Public Sub New(ByVal fileName As String)
            Using stream = File.OpenRead(fileName)
                Doc = New XWPFDocument(stream)
            End Using
        End Sub

        ''' <summary>Reads a whole .docx; the stream may be closed afterwards.</summary>
        Public Sub New(ByVal stream As Stream)
            Doc = New XWPFDocument(stream)
        End Sub

        ''' <summary>The whole document: body, tables, headers and footers.</summary>
        Public ReadOnly Property Range As Range
            Get
                Return New Range(Me)
            End Get
        End Property

        Public Sub Save(ByVal stream As Stream, ByVal format As SaveFormat)
            ' Written through a buffer, so that the caller's stream stays open.
            Using buffer As New MemoryStream()
                Doc.Write(buffer)
                Dim bytes = buffer.ToArray()
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End Sub

        Public Sub Save(ByVal fileName As String, ByVal format As SaveFormat)
            Using stream = File.Create(fileName)
                Save(stream, format)
            End Using
        End Sub

    End Class

    Public Enum ReplaceAction
        Replace
    End Enum

    Public Interface IReplacingCallback
        Function Replacing(ByVal args As ReplacingArgs) As ReplaceAction
    End Interface

    Public Class ReplacingArgs

        Public ReadOnly Property Match As Match
        Public Property Replacement As String

        Friend Sub New(ByVal match As Match)
            Me.Match = match
        End Sub

    End Class

    Public Class Range

        Private ReadOnly Document As Document

        Friend Sub New(ByVal document As Document)
            Me.Document = document
        End Sub

        ''' <summary>
        ''' Replaces every match of the pattern within a paragraph (across its runs) by what the
        ''' callback gives, from the end backwards when isForward is False; the replacement takes
        ''' the formatting of the run where the match begins. Returns the number replaced.
        ''' </summary>
        Public Function Replace(ByVal pattern As Regex, ByVal handler As IReplacingCallback, ByVal isForward As Boolean) As Integer
            Dim targets = AllParagraphs().ToList()
            If Not isForward Then targets.Reverse()
            Dim count = 0
            For Each p In targets
                Dim matches = pattern.Matches(String.Concat(p.Runs.Select(Function(r) r.Text))).Cast(Of Match)().ToList()
                If Not isForward Then matches.Reverse()
                ' The callback sees the matches in order; they are replaced from the last back, so
                ' that earlier positions stay true.
                Dim replacements = (From m In matches Let args = New ReplacingArgs(m)
                                    Where handler.Replacing(args) = ReplaceAction.Replace
                                    Select args).ToList()
                For Each args In replacements.OrderByDescending(Function(a) a.Match.Index)
                    ReplaceText(p, args.Match.Index, args.Match.Length, If(args.Replacement, String.Empty))
                    count += 1
                Next
            Next
            Return count
        End Function

        ''' <summary>Puts text in place of length characters from start of the paragraph's run text.</summary>
        Private Shared Sub ReplaceText(ByVal p As XWPFParagraph, ByVal start As Integer, ByVal length As Integer, ByVal text As String)
            Dim position = 0
            Dim placed = False
            For Each run In p.Runs.ToList()
                Dim runText = run.Text
                Dim runStart = position
                position += runText.Length
                If runText.Length = 0 Then Continue For
                If position <= start OrElse runStart >= start + length AndAlso placed Then Continue For
                Dim cutFrom = Math.Max(start - runStart, 0)
                Dim cutTo = Math.Min(start + length - runStart, runText.Length)
                Dim newText = runText.Substring(0, cutFrom) & If(placed, String.Empty, text) & runText.Substring(cutTo)
                placed = True
                SetRunText(run, newText)
            Next
        End Sub

        ''' <summary>Gives the run this text alone, in one text element.</summary>
        Private Shared Sub SetRunText(ByVal run As XWPFRun, ByVal text As String)
            Dim ctr = run.GetCTR()
            For i = ctr.SizeOfTArray() - 1 To 1 Step -1
                ctr.RemoveT(i)
            Next
            For i = ctr.SizeOfTabArray() - 1 To 0 Step -1
                ctr.RemoveTab(i)
            Next
            run.SetText(text, 0)
        End Sub

        Private Iterator Function AllParagraphs() As IEnumerable(Of XWPFParagraph)
            Dim doc = Document.Doc
            For Each p In Paragraphs(doc.BodyElements)
                Yield p
            Next
            For Each part As IBody In doc.HeaderList.Cast(Of IBody)().Concat(doc.FooterList)
                For Each p In Paragraphs(part.BodyElements)
                    Yield p
                Next
            Next
        End Function

        Private Iterator Function Paragraphs(ByVal elements As IEnumerable(Of IBodyElement)) As IEnumerable(Of XWPFParagraph)
            For Each element In elements
                If TypeOf element Is XWPFParagraph Then
                    Yield DirectCast(element, XWPFParagraph)
                ElseIf TypeOf element Is XWPFTable Then
                    For Each row In DirectCast(element, XWPFTable).Rows
                        For Each cell In row.GetTableCells()
                            For Each p In Paragraphs(cell.BodyElements)
                                Yield p
                            Next
                        Next
                    Next
                End If
            Next
        End Function

    End Class

End Namespace
