Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq

Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Themes

Imports Sydatra.Logging
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient

Friend NotInheritable Class UpdateColorsV1
    Implements IDbxAction

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of UpdateColorsV1)()
    Private Shared ReadOnly XSI As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"

    ''' <summary>
    ''' Union of branding, system and theme colour IDs, compared case-insensitively. It is used only
    ''' to warn about map targets that are not known IDs.
    ''' </summary>
    Private ReadOnly ColorIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Keys and values are both in the form var(--id), compared case-insensitively. A repeated old
    ''' ID keeps the last new ID read.
    ''' </summary>
    Private ReadOnly ColorMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute
        Dim MIN_VERSION As New Version("6.2.0.0")
        Dim MAX_VERSION As New Version("6.2.0.71")

        If (DBX.FromVersion < MIN_VERSION) OrElse (DBX.FromVersion > MAX_VERSION) Then
            Return
        End If

        ' ColorIDs must be filled before InitColorMap, which checks new IDs against it.
        InitColorIDs()
        InitColorMap()

        dal.InitSystemSetting()

        ' All documents are read into memory and the reading connection is closed before any
        ' update opens its own connection.
        Dim documents As Dictionary(Of Guid, String) = LoadDocuments(dal)

        For Each kvp As KeyValuePair(Of Guid, String) In documents
            Dim id As Guid = kvp.Key
            Dim xml As String = kvp.Value

            ' On failure, the text is written to files named from the document ID in hyphenated
            ' form with -new and -old suffixes, and the exception is rethrown, ending the whole
            ' run.
            Try
                xml = UpgradeDocument(xml)
            Catch
                File.WriteAllText($"!{id:D}-new.xml", xml)
                File.WriteAllText($"!{id:D}-old.xml", kvp.Value)
                Throw
            End Try

            ' There is no transaction spanning documents; each save commits on its own.
            SaveDocument(dal, id, xml)
        Next
    End Sub

    ''' <summary>
    ''' IDs repeated across the three sets collapse into one entry.
    ''' </summary>
    Private Sub InitColorIDs()
        For Each tc As ThemeColor In ThemeColors.GetBrandingColors().Values
            ColorIDs.Add(tc.ID)
        Next

        For Each tc As ThemeColor In ThemeColors.GetSystemColors().Values
            ColorIDs.Add(tc.ID)
        Next

        For Each tc As ThemeColor In ThemeColors.GetThemeColors().Values
            ColorIDs.Add(tc.ID)
        Next
    End Sub

    Private Sub InitColorMap()
        ' Resolves to the resource name "UpdateColorsV1.xml".
        Dim data As XDocument = LoadDocument(Path.ChangeExtension("UpdateColorsV1", ".xml"))

        ' Walks root/group/category/color in the empty namespace; elements in any other namespace
        ' are skipped.
        For Each color As XElement In data.Root.
            Elements(XName.Get("group", "")).
            Elements(XName.Get("category", "")).
            Elements(XName.Get("color", ""))

            ' Each color element needs an old attribute, because a missing one yields Nothing and
            ' StartsWith then throws.
            Dim oldId As String = color.@old
            Dim newId As String = color.@new

            ' Both warnings only log; the entry is still added to the map.
            If oldId.StartsWith("veldemex-theme-") OrElse
               oldId.StartsWith("veldemex-branding-") Then
                Log.WarnFormat("old = {0}", oldId)
            End If

            If Not ColorIDs.Contains(newId) Then
                Log.WarnFormat("new = {0}", newId)
            End If

            ' Wrapped so keys match attribute values exactly. For example, old "a1" and new "b2"
            ' become the key "var(--a1)" with the value "var(--b2)".
            oldId = $"var(--{oldId})"
            newId = $"var(--{newId})"

            ColorMap(oldId) = newId
        Next
    End Sub

    Private Function LoadDocuments(dal As DAL) As Dictionary(Of Guid, String)
        ' XCData here only carries the multi-line literal; Value returns that text, which is then
        ' trimmed.
        Dim SQL As String = New XCData("
SELECT [DocumentID], [Content]
FROM [dbo].[Canvas_Document];
").Value.Trim()

        Dim documents As New Dictionary(Of Guid, String)

        Using cnx As SqlConnection = dal.CreateConnection()
            cnx.Open()

            Using cmd As SqlCommand = dal.CreateCommand(cnx, SQL)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim id As Guid = reader.GetGuid(0)
                        Dim content As String = reader.GetString(1)

                        ' Blank content is never loaded, so it is never parsed or saved back.
                        If Not String.IsNullOrWhiteSpace(content) Then
                            documents.Add(id, content)
                        End If
                    End While
                End Using
            End Using

            cnx.Close()
        End Using

        Return documents
    End Function

    Private Sub SaveDocument(dal As DAL, id As Guid, content As String)
        Dim SQL As String = New XCData("
UPDATE [dbo].[Canvas_Document]
SET [Content] = @content
WHERE [DocumentID] = @id;
").Value.Trim()

        Using cnx As SqlConnection = dal.CreateConnection()
            cnx.Open()

            dal.ExecuteNonQuery(
                cnx,
                SQL,
                {
                    New SqlParameter("@id", id),
                    New SqlParameter("@content", content)
                })

            cnx.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Only the document-level BackgroundColor and the elements in content.Elements are visited.
    ''' UpdateHash runs after all replacements and before serialising, so the stored hash matches
    ''' the new content.
    ''' </summary>
    Private Function UpgradeDocument(xml As String) As String
        Dim content As DocumentContent = DocumentContent.FromXML(xml)

        UpgradeColor(content, "BackgroundColor")

        For Each element As Element In content.Elements
            UpgradeElement(element)
        Next

        content.UpdateHash()

        Return DocumentContent.ToXML(content)
    End Function

    ''' <summary>
    ''' Dispatches on the runtime type's simple name, so any type whose name is not listed,
    ''' including a subclass with a different name, passes through unchanged.
    ''' </summary>
    Private Sub UpgradeElement(e As Element)
        Select Case e.GetType().Name
            Case "ChartElement"
                UpgradeChartStyle(e)
            Case "ButtonElement"
                UpgradeButtonStyles(e)
            Case "HyperlinkElement"
                UpgradeColor(e, "ForeColor")
                UpgradeColor(e, "HoverForeColor")
            Case "MarkupElement"
                UpgradeColor(e, "BackgroundColor")
                UpgradeColor(e, "BorderColor")
            Case "ReportElement"
                UpgradeColor(e, "BorderColor")
            Case "TextElement"
                UpgradeColor(e, "BackgroundColor")
                UpgradeColor(e, "BorderColor")
            ' Form buttons use the same JSON Style handling as button elements.
            Case "FormButton"
                UpgradeButtonStyles(e)
            Case "EntityIconField",
                 "EntityNameField",
                 "EntityDescriptionField",
                 "EntityParentField",
                 "EntityProcessField"
                UpgradeColor(e, "LabelColor")
            Case "BatchField",
                 "TextField"
                UpgradeColor(e, "LabelColor")
            Case "BooleanField",
                 "DateField",
                 "DecimalField",
                 "Int32Field",
                 "Int64Field",
                 "StringField"
                UpgradeColor(e, "LabelColor")
            Case "MultiSelectField",
                 "SingleSelectField"
                UpgradeColor(e, "LabelColor")
            Case "EntityField",
                 "UserField"
                UpgradeColor(e, "LabelColor")
            Case "ProcessView"
                UpgradeColor(e, "CurrentKeyBackColor")
                UpgradeColor(e, "CurrentKeyBorderColor")
                UpgradeColor(e, "CurrentKeyForeColor")
                UpgradeColor(e, "CurrentStageBackColor")
                UpgradeColor(e, "CurrentStageBorderColor")
                UpgradeColor(e, "CurrentStageForeColor")
                UpgradeColor(e, "SelectedStageBackColor")
                UpgradeColor(e, "SelectedStageBorderColor")
                UpgradeColor(e, "SelectedStageForeColor")
                UpgradeColor(e, "VisitedKeyBackColor")
                UpgradeColor(e, "VisitedKeyForeColor")
                UpgradeColor(e, "VisitedStageBackColor")
                UpgradeColor(e, "VisitedStageForeColor")
            Case "EllipseElement",
                 "IsoscelesTriangle",
                 "RectangleElement",
                 "RightTriangle"
                UpgradeColor(e, "BackgroundColor")
                UpgradeColor(e, "BorderColor")
            Case "LineElement"
                UpgradeColor(e, "LineColor")
                UpgradeColor(e, "StartCapColor")
                UpgradeColor(e, "EndCapColor")
        End Select
    End Sub

    ''' <summary>
    ''' Style holds JSON with the same four colour properties at the root and under each state;
    ''' paths that are absent are skipped.
    ''' </summary>
    Private Sub UpgradeButtonStyles(element As Element)
        Dim root As JToken = ParseJSON(element, "Style")
        If root Is Nothing Then
            Return
        End If

        UpgradeColor(root, "$.backColor")
        UpgradeColor(root, "$.backColorGradient")
        UpgradeColor(root, "$.borderColor")
        UpgradeColor(root, "$.textColor")

        UpgradeColor(root, "$.focus.backColor")
        UpgradeColor(root, "$.focus.backColorGradient")
        UpgradeColor(root, "$.focus.borderColor")
        UpgradeColor(root, "$.focus.textColor")

        UpgradeColor(root, "$.hover.backColor")
        UpgradeColor(root, "$.hover.backColorGradient")
        UpgradeColor(root, "$.hover.borderColor")
        UpgradeColor(root, "$.hover.textColor")

        UpgradeColor(root, "$.active.backColor")
        UpgradeColor(root, "$.active.backColorGradient")
        UpgradeColor(root, "$.active.borderColor")
        UpgradeColor(root, "$.active.textColor")

        UpgradeColor(root, "$.inactive.backColor")
        UpgradeColor(root, "$.inactive.backColorGradient")
        UpgradeColor(root, "$.inactive.borderColor")
        UpgradeColor(root, "$.inactive.textColor")

        ' Written back even when nothing matched. root.ToString() emits indented JSON, and
        ' comments dropped during parsing are not restored.
        element.Attributes("Style") = root.ToString()
    End Sub

    ''' <summary>
    ''' Same pattern as the button styles, covering the chart's nested areas, series and axes.
    ''' </summary>
    Private Sub UpgradeChartStyle(element As Element)
        Dim root As JToken = ParseJSON(element, "Style")
        If root Is Nothing Then
            Return
        End If

        UpgradeColor(root, "$.chartArea.backColor")
        UpgradeColor(root, "$.chartArea.borderColor")

        UpgradeColor(root, "$.plotArea.backColor")
        UpgradeColor(root, "$.plotArea.borderColor")

        UpgradeColor(root, "$.title.color")

        UpgradeColor(root, "$.legend.border.color")
        UpgradeColor(root, "$.legend.labels.color")

        UpgradeColor(root, "$.series.labels.backColor")
        UpgradeColor(root, "$.series.labels.borderColor")
        UpgradeColor(root, "$.series.labels.color")

        UpgradeColor(root, "$.series.tooltip.backColor")
        UpgradeColor(root, "$.series.tooltip.borderColor")
        UpgradeColor(root, "$.series.tooltip.color")

        UpgradeColor(root, "$.categoryAxis.labels.color")
        UpgradeColor(root, "$.categoryAxis.line.color")
        UpgradeColor(root, "$.categoryAxis.title.color")
        UpgradeColor(root, "$.categoryAxis.majorGridLines.color")
        UpgradeColor(root, "$.categoryAxis.minorGridLines.color")

        UpgradeColor(root, "$.valueAxis.labels.color")
        UpgradeColor(root, "$.valueAxis.line.color")
        UpgradeColor(root, "$.valueAxis.title.color")
        UpgradeColor(root, "$.valueAxis.majorGridLines.color")
        UpgradeColor(root, "$.valueAxis.minorGridLines.color")

        element.Attributes("Style") = root.ToString()
    End Sub

    Private Sub UpgradeColor(content As DocumentContent, name As String)
        UpgradeColor(content.Attributes, name)
    End Sub

    Private Sub UpgradeColor(element As Element, name As String)
        UpgradeColor(element.Attributes, name)
    End Sub

    ''' <summary>
    ''' A missing or blank attribute is left alone. The value is trimmed only for the lookup, so "
    ''' var(--a1) " still matches and is replaced wholesale. Unmapped values such as a literal hex
    ''' colour stay as they are.
    ''' </summary>
    Private Sub UpgradeColor(attrs As Attributes, name As String)
        Dim oldId As String = Nothing

        If Not attrs.TryGetValue(name, oldId) Then
            Return
        End If

        If String.IsNullOrWhiteSpace(oldId) Then
            Return
        End If

        Dim newId As String = Nothing

        If ColorMap.TryGetValue(oldId.Trim(), newId) Then
            attrs(name) = newId
        End If
    End Sub

    Private Sub UpgradeColor(root As JToken, path As String)
        Dim token As JToken = root.SelectToken(path)
        If token Is Nothing Then
            Return
        End If

        ' A JSON null converts to Nothing and is skipped below. An object or array at the path
        ' makes the string conversion throw.
        Dim oldId As String = CStr(token)

        If String.IsNullOrWhiteSpace(oldId) Then
            Return
        End If

        Dim newId As String = Nothing

        If ColorMap.TryGetValue(oldId.Trim(), newId) Then
            token.Replace(newId)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the attribute is absent. Comments are ignored while parsing and line
    ''' info is kept for error messages.
    ''' </summary>
    Private Function ParseJSON(element As Element, name As String) As JToken
        Dim json As String = Nothing

        If Not element.Attributes.TryGetValue(name, json) Then
            Return Nothing
        End If

        Dim settings As New JsonLoadSettings With {
            .CommentHandling = CommentHandling.Ignore,
            .LineInfoHandling = LineInfoHandling.Load
        }

        Return JToken.Parse(json, settings)
    End Function

    ''' <summary>
    ''' The stream and reader are disposed only after XDocument.Load has read the whole document.
    ''' </summary>
    Private Shared Function LoadDocument(path As String) As XDocument
        Using stream As Stream = Sydatra.Core.Internals.ResourceLoader.GetStream(Of DbxObject)(path),
              reader As XmlReader = XmlReader.Create(stream)

            Return XDocument.Load(reader)
        End Using
    End Function
End Class
