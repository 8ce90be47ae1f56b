' Rewrites every stored canvas document that is not blank by parsing its XML, clearing colour
' attributes whose value equals a fixed string, doing the same inside chart style JSON, and
' renaming and retyping the parameters of click actions. Execute sets the order: system settings,
' then the script-name map, then all documents are read into memory, and each one is upgraded and
' written back by ID. The script map is instance state. It must be filled before any document is
' upgraded because UpgradeScriptParameter reads it. Each document is saved before the next is
' upgraded, so an exception ends the loop with earlier documents already saved.
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Canvas.Common
Imports LorroZa.Core.Canvas.Forms
Imports LorroZa.Services.Canvas
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports Sydatra.Logging
Imports Newtonsoft.Json.Linq
Imports Sydatra.Data.SqlClient

Friend NotInheritable Class CanvasV9
    Implements IDbxAction

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of CanvasV9)

    Private Shared ReadOnly XSI As XNamespace = XNamespace.Get("http://www.w3.org/2001/XMLSchema-instance")

    ''' <summary>
    ''' Looks up rule script IDs by script name with a case-insensitive comparer, so "Approve" and
    ''' "APPROVE" find the same ID; when the table holds duplicate names, the last row read wins
    ''' because the indexer overwrites.
    ''' </summary>
    Private ReadOnly RuleScriptMap As New Dictionary(Of String, Guid)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The map must be built before the loop, since script parameters are resolved while each
    ''' document is upgraded.
    ''' </summary>
    Friend Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute
        dal.InitSystemSetting()
        InitRuleScriptMap(dal)

        Dim docs As Dictionary(Of Guid, String)
        docs = LoadDocuments(dal)

        ' All documents are loaded and their reading connection is closed before any update runs,
        ' so updates never share a connection with the open reader.
        For Each doc As KeyValuePair(Of Guid, String) In docs
            Dim id As Guid = doc.Key
            Dim content As String = doc.Value

            Try
                content = UpgradeDocument(content)
            Catch ex As Exception
                ' On failure, files named after the document ID with a leading "!" are written to
                ' the process working directory, and the exception is rethrown, which stops the
                ' whole run.
                System.IO.File.WriteAllText($"!{id:D}-new.xml", content)
                System.IO.File.WriteAllText($"!{id:D}-old.xml", doc.Value)
                Throw ' debug pause!
            End Try

            SaveDocument(dal, id, content)
        Next
    End Sub

    Private Sub InitRuleScriptMap(dal As DAL)
        ' The CDATA literal holds multi-line SQL text, and Trim strips the line breaks around it.
        Dim sql As String = New XCData(<![CDATA[
SELECT [ScriptID], [Name]
FROM [dbo].[Rule_Script];
]]>).Value.Trim()

        Using cnn As SqlConnection = dal.CreateConnection()
            cnn.Open()

            Using cmd As SqlCommand = dal.CreateCommand(cnn, sql)
                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim id As Guid
                        Dim name As String
                        id = rdr.GetGuid(0)
                        ' GetString throws when the Name column is NULL, so every script row needs
                        ' a name.
                        name = rdr.GetString(1)
                        ' Indexer assignment rather than Add means a repeated name replaces the
                        ' earlier ID instead of throwing.
                        RuleScriptMap(name) = id
                    End While
                End Using
            End Using

            cnn.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Returns every document keyed by ID; rows whose content is empty or whitespace are left out
    ''' and so are never rewritten.
    ''' </summary>
    Private Function LoadDocuments(dal As DAL) As Dictionary(Of Guid, String)
        Dim sql As String = New XCData(<![CDATA[
SELECT [DocumentID], [Content]
FROM [dbo].[Canvas_Document];
]]>).Value.Trim()

        Dim result As New Dictionary(Of Guid, String)

        Using cnn As SqlConnection = dal.CreateConnection()
            cnn.Open()

            Using cmd As SqlCommand = dal.CreateCommand(cnn, sql)
                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim id As Guid
                        Dim content As String

                        id = rdr.GetGuid(0)
                        ' A NULL Content value makes GetString throw, which ends the load.
                        content = rdr.GetString(1)

                        If Not String.IsNullOrWhiteSpace(content) Then
                            result.Add(id, content)
                        End If
                    End While
                End Using
            End Using

            cnn.Close()
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Overwrites one document's content by ID; an ID with no matching row updates nothing and
    ''' raises no error here.
    ''' </summary>
    Private Sub SaveDocument(dal As DAL, id As Guid, content As String)
        Dim sql As String = New XCData(<![CDATA[
UPDATE [dbo].[Canvas_Document]
SET [Content] = @content
WHERE [DocumentID] = @id;
]]>).Value.Trim()

        Using cnn As SqlConnection = dal.CreateConnection()
            cnn.Open()

            dal.ExecuteNonQuery(cnn, sql,
                New SqlParameter("@id", id),
                New SqlParameter("@content", content)
            )

            cnn.Close()
        End Using
    End Sub

    ''' <summary>
    ''' The document-level BackgroundColor is handled first, then each element. UpdateHash runs only
    ''' after all edits, so it sees the final content before the document is serialized back to XML.
    ''' </summary>
    Private Function UpgradeDocument(xml As String) As String
        Dim doc As DocumentContent = DocumentContent.FromXML(xml)

        UpgradeColor(doc, "BackgroundColor", "#FFFFFF")

        For Each element As Element In doc.Elements
            UpgradeElement(element)
        Next

        doc.UpdateHash()

        Return DocumentContent.ToXML(doc)
    End Function

    ''' <summary>
    ''' Dispatch uses the exact runtime type name, so a subclass with a different name falls to Case
    ''' Else. Names without the "Element" suffix, such as "ProcessView", are matched exactly as
    ''' written.
    ''' </summary>
    Private Sub UpgradeElement(e As Element)
        Select Case e.GetType().Name
            Case "ChartElement"
                UpgradeChart(e)

            Case "ButtonElement"
                UpgradeAction(DirectCast(e, ButtonElement).OnClick)

            Case "HyperlinkElement"
                UpgradeAction(DirectCast(e, HyperlinkElement).OnClick)
                UpgradeColor(e, "ForeColor", "#118AEE")
                UpgradeColor(e, "HoverForeColor", "#FF0000")

            Case "ImageButtonElement"
                UpgradeAction(DirectCast(e, ImageButtonElement).OnClick)

            Case "MarkupElement"
                UpgradeColor(e, "BackgroundColor", "#FFFFFF")
                UpgradeColor(e, "BorderColor", "#666666")

            Case "EllipseElement",
                 "IsoscelesTriangle",
                 "RectangleElement",
                 "RightTriangle"

                UpgradeColor(e, "BackgroundColor", "#EEEEEE")
                UpgradeColor(e, "BorderColor", "#CCCCCC")

            Case "LineElement"
                UpgradeColor(e, "LineColor", "#000000")
                UpgradeColor(e, "StartCapColor", "#000000")
                UpgradeColor(e, "EndCapColor", "#000000")

            Case "ProcessView"
                UpgradeColor(e, "CurrentKeyBackColor", "#FFFFFF")
                UpgradeColor(e, "CurrentKeyBorderColor", "#007ACC")
                UpgradeColor(e, "CurrentKeyForeColor", "#000000")
                UpgradeColor(e, "CurrentStageBackColor", "#FFFFFF")
                UpgradeColor(e, "CurrentStageBorderColor", "#007ACC")
                UpgradeColor(e, "CurrentStageForeColor", "#000000")
                UpgradeColor(e, "SelectedStageBackColor", "#C9DEF5")
                UpgradeColor(e, "SelectedStageForeColor", "#000000")
                UpgradeColor(e, "VisitedKeyBackColor", "#F3F3F3")
                UpgradeColor(e, "VisitedKeyForeColor", "#000000")
                UpgradeColor(e, "VisitedStageBackColor", "#F3F3F3")
                UpgradeColor(e, "VisitedStageForeColor", "#000000")

            Case "ReportElement"
                UpgradeColor(e, "BorderColor", "#CCCCCC")

            ' Only types not named above reach this check, so a FormField whose type name matches
            ' an earlier case never gets its LabelColor handled.
            Case Else
                If TypeOf e Is FormField Then
                    UpgradeColor(e, "LabelColor", "#000000")
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Any action missing a plugin ID, action ID or parameter list is left as it is. The plugin ID
    ''' is trimmed and lowercased, so " BuiltIn " selects the builtin branch, and unknown plugins
    ''' are untouched.
    ''' </summary>
    Private Sub UpgradeAction(action As Action)
        If action Is Nothing OrElse
           String.IsNullOrWhiteSpace(action.PluginID) OrElse
           String.IsNullOrWhiteSpace(action.ID) OrElse
           action.Parameters Is Nothing Then
            Return
        End If

        Select Case action.PluginID.Trim().ToLower()
            Case "builtin"
                ' The action-level change runs before the parameter pass, so an inserted
                ' "eventName" parameter also goes through UpgradeBuiltinParameter, where no case
                ' matches it.
                UpgradeBuiltinAction(action)
                UpgradeActionParameters(action, AddressOf UpgradeBuiltinParameter)

            Case "appra"
                UpgradeActionParameters(action, AddressOf UpgradeAppraParameter)

            Case "impex"
                UpgradeActionParameters(action, AddressOf UpgradeImpexParameter)

            Case "rosera"
                UpgradeActionParameters(action, AddressOf UpgradeRoseRAParameter)

            Case "kawa"
                UpgradeActionParameters(action, AddressOf UpgradeKawaParameter)

        End Select
    End Sub

    ''' <summary>
    ''' The action ID is normalised once and passed to the plugin-specific handler for each
    ''' parameter, which edits the parameter in place. Parameters with blank names are skipped
    ''' because the handlers call Trim on the name.
    ''' </summary>
    Private Sub UpgradeActionParameters(action As Action, task As Action(Of String, ActionParameter))
        Dim actionID As String
        actionID = action.ID.Trim().ToLower()

        For Each p As ActionParameter In action.Parameters
            If Not String.IsNullOrWhiteSpace(p.Name) Then
                task.Invoke(actionID, p)
            End If
        Next
    End Sub

    Private Sub UpgradeBuiltinAction(action As Action)
        If String.Equals(action.ID, "execute-rule", StringComparison.OrdinalIgnoreCase) Then
            ' "Event Name" has been added to the "Execute Rule" plugin,
            ' so we need to update existing elements that use that plugin
            If action.Parameters?.Count < 4 Then
                Dim eventNameParameter As New ActionParameter
                eventNameParameter.Name = "eventName"
                eventNameParameter.Type = ParameterType.RuleEventType
                action.Parameters.Insert(2, eventNameParameter) ' after entity ID and script name
            End If
        End If
    End Sub

    ''' <summary>
    ''' Old display-style names are matched after trimming and lowercasing, so "Entity ID" becomes
    ''' "entityId". Only the listed action and name pairs change, and every other parameter keeps
    ''' its name.
    ''' </summary>
    Private Sub UpgradeBuiltinParameter(actionID As String, p As ActionParameter)
        Dim name As String
        name = p.Name.Trim().ToLower()

        Select Case actionID
            Case "create-entity"
                Select Case name
                    Case "entity type id"
                        p.Name = "entityTypeId"

                    Case "parent entity id"
                        p.Name = "parentId"

                End Select

            Case "download-report"
                Select Case name
                    Case "entity id"
                        p.Name = "entityId"

                    Case "report id"
                        p.Name = "reportId"
                        ' Besides the rename, the report parameter's type is set to EntityID.
                        p.Type = ParameterType.EntityID

                End Select

            Case "execute-rule"
                Select Case name
                    Case "entity id"
                        p.Name = "entityId"

                    Case "script name"
                        UpgradeScriptParameter(p)

                    Case "refresh"
                        UpgradeBooleanParameter(p, "refresh")

                End Select

            Case "open-email-client-message"
                ' Every parameter of this action is renamed to its own trimmed lowercase form, so
                ' " Subject " becomes "subject".
                p.Name = name

            Case "open-entity"
                Select Case name
                    Case "entity id"
                        p.Name = "entityId"

                    Case "folder id"
                        p.Name = "folderId"

                    Case "new window?"
                        UpgradeBooleanParameter(p, "newWindow")

                End Select

            Case "open-global-view"
                Select Case name
                    Case "view id"
                        p.Name = "viewId"

                    Case "new window?"
                        UpgradeBooleanParameter(p, "newWindow")

                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Same renaming scheme as the builtin handler, limited to the action IDs listed, with "script
    ''' name" converted to a script ID parameter.
    ''' </summary>
    Private Sub UpgradeAppraParameter(actionID As String, p As ActionParameter)
        Dim name As String
        name = p.Name.Trim().ToLower()

        Select Case actionID
            Case "download-template"
                If name = "template type" Then
                    p.Name = "templateType"
                End If

            Case "download-workbook"
                If name = "entity id" Then
                    p.Name = "entityId"
                End If

            Case "export"
                Select Case name
                    Case "entity id"
                        p.Name = "entityId"

                    Case "file type"
                        p.Name = "fileType"

                End Select

            Case "import"
                Select Case name
                    Case "entity id"
                        p.Name = "entityId"

                    Case "file type"
                        p.Name = "fileType"

                    Case "folder id"
                        p.Name = "folderId"

                    Case "document type"
                        p.Name = "documentType"

                    Case "script name"
                        UpgradeScriptParameter(p)

                End Select

        End Select
    End Sub

    ''' <summary>
    ''' Differs from the Appra mapping in two ways: download-workbook also renames "file type", and
    ''' import also converts "refresh" to a Boolean.
    ''' </summary>
    Private Sub UpgradeImpexParameter(actionID As String, p As ActionParameter)
        Dim name As String
        name = p.Name.Trim().ToLower()

        Select Case actionID
            Case "download-template"
                If name = "template type" Then
                    p.Name = "templateType"
                End If

            Case "download-workbook"
                Select Case name
                    Case "entity id"
                        p.Name = "entityId"

                    Case "file type"
                        p.Name = "fileType"

                End Select

            Case "export"
                Select Case name
                    Case "entity id"
                        p.Name = "entityId"

                    Case "file type"
                        p.Name = "fileType"

                End Select

            Case "import"
                Select Case name
                    Case "entity id"
                        p.Name = "entityId"

                    Case "file type"
                        p.Name = "fileType"

                    Case "folder id"
                        p.Name = "folderId"

                    Case "document type"
                        p.Name = "documentType"

                    Case "script name"
                        UpgradeScriptParameter(p)

                    Case "refresh"
                        UpgradeBooleanParameter(p, "refresh")

                End Select

        End Select
    End Sub

    ''' <summary>
    ''' Only the two project actions are handled; "script name" and "refresh" are converted, not
    ''' just renamed.
    ''' </summary>
    Private Sub UpgradeRoseRAParameter(actionID As String, p As ActionParameter)
        Dim name As String
        name = p.Name.Trim().ToLower()

        Select Case actionID
            Case "download-project"
                If name = "entity id" Then
                    p.Name = "entityId"
                End If

            Case "import-project"
                Select Case name
                    Case "entity id"
                        p.Name = "entityId"

                    Case "folder id"
                        p.Name = "folderId"

                    Case "document type"
                        p.Name = "documentType"

                    Case "script name"
                        UpgradeScriptParameter(p)

                    Case "refresh"
                        UpgradeBooleanParameter(p, "refresh")

                End Select

        End Select
    End Sub

    Private Sub UpgradeKawaParameter(actionID As String, p As ActionParameter)
        Dim name As String
        name = p.Name.Trim().ToLower()

        Select Case actionID
            ' The same "application id" rename applies to all five instance and plugin actions.
            Case "copy-instance", "delete-instance", "install-instance", "install-plugin", "upgrade-instance"
                If name = "application id" Then
                    p.Name = "applicationId"
                End If

            Case "upload-platform"
                If name = "platform id" Then
                    p.Name = "platformId"
                End If

            Case "delete-plugin-package", "upload-plugin-package"
                If name = "plugin id" Then
                    p.Name = "pluginId"
                End If

        End Select
    End Sub

    ''' <summary>
    ''' The name and type are always set first, and then the value is converted. Blank or Nothing
    ''' becomes False, and an integer string becomes True when nonzero, so "1" and "-3" give True
    ''' and "0" gives False. Text that is not an integer, such as "yes", keeps its original string
    ''' value.
    ''' </summary>
    Private Sub UpgradeBooleanParameter(p As ActionParameter, name As String)
        p.Name = name
        p.Type = ParameterType.Boolean

        Dim value As String
        value = CStr(p.Value)

        If String.IsNullOrWhiteSpace(value) Then
            p.Value = False
        Else
            Dim i As Integer = 0

            If Integer.TryParse(value, i) Then
                p.Value = i <> 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' The stored value changes from a script name to that script's ID as a string, and the old
    ''' name is kept in Label. A name missing from the map leaves Value as Nothing but still sets
    ''' Label. The lookup ignores case but does not trim, so " Approve" does not match "Approve".
    ''' </summary>
    Private Sub UpgradeScriptParameter(p As ActionParameter)
        p.Name = "scriptId"
        p.Type = ParameterType.ScriptID

        Dim name As String
        name = CStr(p.Value)

        If String.IsNullOrWhiteSpace(name) Then
            p.Value = Nothing
        Else
            p.Label = name

            Dim id As Guid
            If RuleScriptMap.TryGetValue(name, id) Then
                ' Guid.ToString() gives the hyphenated lowercase form, for example
                ' "3f2504e0-4f89-11d3-9a0c-0305e82c3301".
                p.Value = id.ToString()
            Else
                p.Value = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Elements without a Style attribute are untouched. The style is parsed as JSON with comments
    ''' ignored, so the comments are absent from the text written back. A parse error propagates up
    ''' to Execute's handler and stops the run.
    ''' </summary>
    Private Sub UpgradeChart(element As Element)
        Dim styleJson As String = Nothing
        If element.Attributes.TryGetValue("Style", styleJson) Then

            Dim loadSettings As New JsonLoadSettings()
            loadSettings.CommentHandling = CommentHandling.Ignore
            loadSettings.LineInfoHandling = LineInfoHandling.Load

            Dim root As JToken = JToken.Parse(styleJson, loadSettings)

            ' Each path clears a colour only when it exists and equals the given string; paths
            ' missing from the style are skipped.
            UpgradeColor(root, "$.title.color", "#000000")
            UpgradeColor(root, "$.chartArea.backColor", "#FFFFFF")
            UpgradeColor(root, "$.chartArea.borderColor", "#000000")
            UpgradeColor(root, "$.plotArea.backColor", "#FFFFFF")
            UpgradeColor(root, "$.plotArea.borderColor", "#000000")
            UpgradeColor(root, "$.legend.border.color", "#FFFFFF")
            UpgradeColor(root, "$.legend.labels.color", "#000000")
            UpgradeColor(root, "$.categoryAxis.title.color", "#000000")
            UpgradeColor(root, "$.categoryAxis.labels.color", "#000000")
            UpgradeColor(root, "$.categoryAxis.line.color", "#DDDDDD")
            UpgradeColor(root, "$.categoryAxis.majorGridLines.color", "#DDDDDD")
            UpgradeColor(root, "$.categoryAxis.minorGridLines.color", "#DDDDDD")
            UpgradeColor(root, "$.valueAxis.title.color", "#000000")
            UpgradeColor(root, "$.valueAxis.labels.color", "#000000")
            UpgradeColor(root, "$.valueAxis.line.color", "#DDDDDD")
            UpgradeColor(root, "$.valueAxis.majorGridLines.color", "#DDDDDD")
            UpgradeColor(root, "$.valueAxis.minorGridLines.color", "#DDDDDD")

            ' The whole style string is replaced with the re-serialized tree, so its formatting
            ' can differ from the original even when no colour changed.
            element.Attributes("Style") = root.ToString()
        End If
    End Sub

    '
    ' Color Variable
    '

    Private Sub UpgradeColor(content As DocumentContent, name As String, def As String)
        ' Passes Nothing as the replacement, so a matching document-level colour is cleared rather
        ' than replaced.
        UpgradeColor(content.Attributes, name, def, Nothing)
    End Sub

    Private Sub UpgradeColor(element As Element, name As String, def As String)
        ' Same as the document overload but for one element's attributes; matching colours are
        ' cleared.
        UpgradeColor(element.Attributes, name, def, Nothing)
    End Sub

    ''' <summary>
    ''' Changes an attribute only when it is present and equal to def ignoring case, so "#ffffff"
    ''' matches "#FFFFFF" but "#FFF" does not. A matched value becomes var when var is non-blank, or
    ''' Nothing otherwise; every shown caller passes Nothing.
    ''' </summary>
    Private Sub UpgradeColor(attrs As Attributes, name As String, def As String, var As String)
        Dim value As String = Nothing
        If attrs.TryGetValue(name, value) AndAlso
           String.Equals(value, def, StringComparison.OrdinalIgnoreCase) Then

            If String.IsNullOrWhiteSpace(var) Then
                ' The key is assigned Nothing instead of being removed, so its entry stays in the
                ' attribute collection.
                attrs(name) = Nothing
            Else
                attrs(name) = var
            End If
        End If
    End Sub

    '
    ' Raw JSON
    '

    Private Sub UpgradeColor(root As JToken, path As String, def As String)
        ' SelectToken returns Nothing for a path that is missing, and the check below then skips
        ' it.
        Dim token As JToken = root.SelectToken(path)

        If token IsNot Nothing AndAlso
           String.Equals(CStr(token), def, StringComparison.OrdinalIgnoreCase) Then

            ' The matched token is replaced within its parent, so the property key remains in the
            ' JSON and only its colour value is dropped.
            token.Replace(Nothing)
        End If
    End Sub

End Class
