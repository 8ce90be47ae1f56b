' Normalizes the layout of an XML rule script so that formatting it again gives the same text
' instead of piling up blank lines. Format trims and parses the text, then PreFormat walks the
' tree, rejecting text mixed with elements and swapping line breaks inside text and comments for
' NewLineMarker so the formatter cannot reflow them. Blank lines are then swapped for BlankMarker
' comments, the document is reparsed and formatted, the markers are stripped and the line breaks
' restored. A parse or mixed-content failure returns the trimmed input, or throws a
' ServiceException when the matching option is set; a formatting failure always returns it.
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq

Imports Sydatra
Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Logging
Imports Sydatra.Server.Services

Imports LorroZa.Core.Rules
Imports LorroZa.Core.Security
Imports LorroZa.Core.Tags


Namespace Services.Rules

    Friend NotInheritable Class ScriptFormatter

#Region " Declarations "

        ' NOTES
        ' This class is used to format rule scripts.
        ' It attempts to elliminate the blank line issues on end of text nodes which causes 
        ' the re-formatting process to stack blank lines on top of each other with each re-format
        ' which in turn leads the changes to be committed to the version history when really nothing
        ' has changed other than the rule script has been re-formatted. So this class tries to 
        ' clean up the blank lines. In the case of mixed content however you cannot use blank lines
        ' so the ScriptFormatter will throw a ServiceException that can be caught.


        Private Shared ReadOnly BlankLines As Regex = _
            New Regex("^\s*(\r?\n|\r)", RegexOptions.Multiline)

        ''' <summary>
        ''' An XML comment holding a GUID made once per process, so it survives reparsing as a node
        ''' and is unlikely to match real script text.
        ''' </summary>
        Private Shared ReadOnly BlankMarker As String = _
            New XComment(Guid.NewGuid().ToString("B")).ToString()

        ''' <summary>
        ''' Matches a whole line holding only the marker, its surrounding blanks and its line break
        ''' (or end of text), so removing it leaves no empty line; the multiline ^ with \s* can also
        ''' swallow blank lines just before it.
        ''' </summary>
        Private Shared ReadOnly BlankMarkers As Regex = _
            New Regex(String.Format("^\s*{0}[^\S\r\n]*(?:\r\n|\n|\r|$)", BlankMarker), RegexOptions.Multiline)

        ''' <summary>
        ''' Matches CRLF, LF or a lone CR, so every line-break style is replaced.
        ''' </summary>
        Private Shared ReadOnly NewLines As Regex = _
             New Regex("\r?\n|\r", RegexOptions.Multiline)

        ''' <summary>
        ''' Plain GUID text rather than a comment, so it stays inside a text or comment value while
        ''' the document is formatted.
        ''' </summary>
        Private Shared ReadOnly NewLineMarker As String = _
            Guid.NewGuid().ToString("B")

        Private Shared ReadOnly Log As ILog = _
            LogManager.GetLogger(Of ScriptFormatter)()

#End Region ' Declarations

#Region " Constructors "

#End Region ' Constructors

#Region " Methods "

        Friend Shared Function Format(
                content As String,
                Optional usePreferences As Boolean = False,
                Optional throwOnParse As Boolean = False,
                Optional throwOnMixed As Boolean = False) As String

            If String.IsNullOrWhiteSpace(content) Then
                Return content
            End If

            ' The trimmed text is what every failure path returns, not the caller's original
            ' string.
            content = content.Trim()

            Dim doc As XDocument = Nothing
            If Not TryParse(content, doc, throwOnParse) Then
                Return content
            End If

            If Not PreFormat(doc, throwOnMixed) Then
                Return content
            End If

            Try

                ' Serialized without formatting, so the whitespace kept by TryParse is still
                ' present.
                Dim formatted As String = doc.ToString(SaveOptions.DisableFormatting)
                ' Multiline ^\s* followed by a break matches each whitespace-only line; for
                ' "<a>\n\n  <b/>" the empty second line's "\n" becomes the marker, giving
                ' "<a>\n<!--marker-->  <b/>".
                formatted = BlankLines.Replace(formatted, BlankMarker)

                ' Parsing without PreserveWhitespace drops the old indentation, while the marker
                ' comments stay as nodes recording where the blank lines were.
                doc = XDocument.Parse(formatted)

                If (usePreferences) Then
                    formatted = doc.Format(User.GetCurrentUser.Preferences.XmlFormatSettings.GetSettings(True))
                Else
                    formatted = doc.Format(True)
                End If
                ' Marker-only lines are removed first, then any marker left mid-line, then the
                ' protected line breaks come back as CRLF whatever style the input used.
                formatted = BlankMarkers.Replace(formatted, String.Empty)
                formatted = formatted.Replace(BlankMarker, String.Empty)
                formatted = formatted.Replace(NewLineMarker, Chr(13) + Chr(10))

                Return formatted

            Catch ex As Exception
                'CONSIDER: Maybe we do want to throw an exception
                If Log.IsDebugEnabled Then Log.Warn("Format failed!", ex)
                ' Formatting errors never reach the caller; the warning is logged only when debug
                ' logging is on.
                Return content
            End Try

        End Function

        Private Shared Function TryParse(
                content As String,
                ByRef doc As XDocument,
                throwOnParse As Boolean) As Boolean

            Try
                ' Line info is kept so ThrowMixedException can report the script line of offending
                ' text.
                doc = XDocument.Parse(content, LoadOptions.PreserveWhitespace Or LoadOptions.SetLineInfo)
                Return True
            Catch ex As XmlException
                ' Without throwOnParse both catch branches fall through to return False with doc
                ' still Nothing.
                If throwOnParse Then
                    Throw New ServiceException(ServiceError.ScriptContentError, ex.Message).
                        AddTag("ScriptLine", ex.LineNumber)
                End If
            Catch ex As Exception
                'Rare, most exceptions will be from XmlException
                If Log.IsDebugEnabled Then Log.Debug("Parse failed!", ex)
                If throwOnParse Then
                    Throw New ServiceException(ServiceError.ScriptContentError, ex.Message)
                End If
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Checks each container's direct children in one pass, then recurses into every child; a
        ''' False result is passed straight up, and any edits already made to doc are harmless
        ''' because Format then returns the trimmed string.
        ''' </summary>
        Private Shared Function PreFormat(parent As XNode, throwOnMixed As Boolean) As Boolean

            Dim container As XContainer = TryCast(parent, XContainer)

            If container Is Nothing Then
                'Nothing to do -- return Value not relevant
                Return True
            End If

            Dim isElement As Boolean = False
            Dim hasText As Boolean = False
            Dim lastText As XText = Nothing
            For Each node As XNode In container.Nodes()
                Select Case node.NodeType
                    Case XmlNodeType.Element
                        isElement = True
                        ' An element after non-blank text is mixed content, as in <a>x<b/></a>.
                        If hasText Then
                            If throwOnMixed Then
                                ThrowMixedException(lastText)
                            End If
                            Return False
                        End If
                    Case XmlNodeType.Text, XmlNodeType.CDATA
                        ' Only the first non-blank text node of a container is examined, so later
                        ' text nodes keep their line breaks.
                        If Not hasText Then
                            Dim text As XText = CType(node, XText)
                            If Not String.IsNullOrWhiteSpace(text.Value) Then
                                hasText = True
                                lastText = text
                                ' Text after an element is also mixed, as in <a><b/>x</a>;
                                ' whitespace-only text between elements never sets hasText.
                                If isElement Then
                                    If throwOnMixed Then
                                        ThrowMixedException(lastText)
                                    End If
                                    Return False
                                Else
                                    text.Value = NewLines.Replace(text.Value, NewLineMarker)
                                End If
                            End If
                        End If
                    Case XmlNodeType.Comment
                        Dim comment As XComment = CType(node, XComment)
                        ' Every comment in the container gets its line breaks protected, not only
                        ' the first.
                        comment.Value = NewLines.Replace(comment.Value, NewLineMarker)
                End Select
            Next

            'Recursively Process Child Elements
            For Each node As XNode In container.Nodes()
                If Not PreFormat(node, throwOnMixed) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Private Shared Sub ThrowMixedException(text As XText)
            Dim ex As New ServiceException(ServiceError.ScriptContentError,
                "Mixing text and elements is not allowed.")
            ' XText implements IXmlLineInfo; line info is present only because TryParse loaded the
            ' document with SetLineInfo.
            Dim lineInfo As IXmlLineInfo = text
            If lineInfo.HasLineInfo Then
                ex.AddTag("ScriptLine", lineInfo.LineNumber)
            End If
            Throw ex
        End Sub

#End Region ' Methods

    End Class

End Namespace
