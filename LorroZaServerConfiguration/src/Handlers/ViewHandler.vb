' Imports saved views from an export document and rewrites every identifier embedded in them to
' the ids assigned on this system. Import walks each view element in its own DataSession, and
' ImportView builds a View from its attributes and children. UpdateBounds and UpdateDesign then
' decode the base64 UTF-16 XML blobs, rewrite column ids, filter values and anchor type lists in
' place, and store the XML back on the view before it is persisted. ConvertID does the column-id
' remapping through Task.UpdateID and caches each result on the Task. It also flags single-select
' columns, so a filter's column id must be converted before its values are remapped.
Imports System.Xml.Linq
Imports System.Text.RegularExpressions

Imports Sydatra
Imports Sydatra.Data
Imports Sydatra.Core.Extensions
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Queries

Imports <xmlns:q="http://schemas.datacontract.org/2004/07/LorroZa.Core.Queries">

Namespace Handlers

    ''' <summary>
    ''' Provides functionality to handle the importing of views.
    ''' </summary>
    Friend Class ViewHandler
        Inherits ImportHandler

        ''' <summary>
        ''' The patterns are not anchored, so the shorter ones also match longer prefixes;
        ''' ConvertPrefix therefore tries the three-part pattern first and the one-part pattern
        ''' last.
        ''' </summary>
        Private Shared ReadOnly REX_PREFIX_1 As New Regex("d([0-9]+)")
        Private Shared ReadOnly REX_PREFIX_2 As New Regex("d([0-9]+)ext([0-9]+)col([0-9]+)")
        Private Shared ReadOnly REX_PREFIX_3 As New Regex("d([0-9]+)ext([0-9]+)col([0-9]+)ext([0-9]+)col([0-9]+)")

        ''' <summary>
        ''' Initializes a new instance of the ViewHandler class.
        ''' </summary>
        Friend Sub New(task As ImportTask)
            MyBase.New(task)
        End Sub

        ' Methods (friend)

        Friend Overrides Sub PreImport(root As XElement)

            ' Selects existing View rows whose ViewType is not 1 and hands them, with the "Found
            ' Views." message, to the base class check before anything is imported.
            Dim sql As String = "SELECT * FROM [dbo].[View] WHERE [ViewType] <> 1"
            PreImportCheck(sql, "Found Views.")

        End Sub

        Friend Overrides Sub [Import](root As XElement)

            ' An export without view elements adds no "Importing Views" message and opens no
            ' session.
            If root.<views>.<view>.Any = False Then
                Return
            End If

            AddInfo("Importing Views ...")

            For Each e In root.<views>.<view>
                Using New DataSession()
                    ImportView(e)
                End Using
            Next

        End Sub

        ' Methods (private)

        Private Sub ImportView(e As XElement)

            Dim name As String = Nothing
            name = GetString(e.<name>)
            Dim desc As String = Nothing
            desc = GetString(e.<desc>)

            SetAction("Creating View: {0} ...", name)

            Dim vType As ViewType
            ' The type attribute is parsed with case ignored (the True argument), and the qt
            ' attribute is loaded as the view's query template.
            vType = e.@<type>.ToEnum(Of ViewType)(True)
            Dim qt As QueryTemplate
            qt = QueryTemplate.Load(e.@<qt>)

            Dim vw = New View(vType, qt, name, desc, True)
            vw.Category = ImportHandler.GetString(e.<cat>)
            vw.IsPublic = ParseBoolean(e.@<public>, False)
            vw.IsShortcut = ParseBoolean(e.@<shortcut>, False)

            ' A custom id is applied only when the cid attribute has non-blank text.
            If String.IsNullOrWhiteSpace(e.@<cid>) = False Then
                vw.SetCustomId(e.@<cid>, False)
            End If

            ' Bounds and design are rewritten and stored before Persist, so the saved view already
            ' carries the remapped ids.
            UpdateView(vw, e)

            vw.Persist()

            ' The exported id attribute must be an integer; it is recorded against the id the view
            ' holds after Persist so that Task.UpdateID(Of View) can translate it.
            Dim id = Integer.Parse(e.@<id>)
            Task.RegisterID(Of View)(id, vw.Id)

        End Sub

        Protected Sub UpdateView(v As View, parent As XElement)
            UpdateBounds(v, parent)
            UpdateDesign(v, parent)
        End Sub

        Private Sub UpdateBounds(v As View, parent As XElement)

            ' ToXML returns Nothing when the bounds element is missing or blank, and then the view
            ' keeps the bounds it already has.
            Dim xml = ToXML(parent.<bounds>)
            If xml Is Nothing Then Return

            Dim doc = XDocument.Parse(xml)

            Dim bounds = doc.Root
            ' Only the first Anchor element is remapped; UpdateAnchor ignores Nothing.
            UpdateAnchor(bounds.<q:Anchor>.FirstOrDefault())

            For Each e In bounds.<q:Columns>.<q:Items>.<q:Column>.<q:Id>
                UpdateColumnID(e)
            Next

            For Each e In bounds.<q:Condition>
                UpdateCondition(e)
            Next

            For Each e In bounds.<q:SearchColumns>.<q:Items>.<q:Column>.<q:Id>
                UpdateColumnID(e)
            Next

            ' The XML is written back without formatting, so only the rewritten values differ from
            ' the imported text.
            xml = doc.ToString(SaveOptions.DisableFormatting)
            v.ImportBounds(xml)

        End Sub

        Private Sub UpdateDesign(v As View, parent As XElement)

            Dim xml = ToXML(parent.<design>)
            If xml Is Nothing Then Return

            Dim doc = XDocument.Parse(xml)

            Dim design = doc.Root
            For Each e In design.<q:Columns>.<q:Items>.<q:Column>.<q:Id>
                UpdateColumnID(e)
            Next

            For Each e In design.<q:ColumnFilters>.<q:Items>.<q:Filter>
                UpdateFilter(e)
            Next

            For Each e In design.<q:Condition>
                UpdateCondition(e)
            Next

            For Each e In design.<q:OrderBy>.<q:Items>.<q:Order>.<q:Id>
                UpdateColumnID(e)
            Next

            xml = doc.ToString(SaveOptions.DisableFormatting)
            v.ImportDesign(xml)

        End Sub

        Protected Sub UpdateAnchor(parent As XElement)

            If parent Is Nothing Then Return

            ' Each Items value is a comma-separated list of document type ids, e.g. "3,7" becomes
            ' the two remapped ids joined with a comma. An empty or non-numeric entry fails the
            ' CType conversion.
            For Each e In parent.<q:DocTypes>.<q:Items>
                Dim lst As New List(Of Integer)

                Dim items = e.Value.Split(","c)
                For Each sid In items
                    Dim id As Integer = CType(sid, Integer)
                    id = Task.UpdateID(Of Core.Files.DocumentType)(id)
                    lst.Add(id)
                Next
                e.Value = String.Join(",", lst)
            Next

            ' Node Types lists are handled the same way, but each entry is remapped as an entity
            ' type id.
            For Each e In parent.<q:Nodes>.<q:Node>.<q:Types>
                Dim lst As New List(Of Integer)

                Dim items = e.Value.Split(","c)
                For Each sid In items
                    Dim id As Integer = CType(sid, Integer)
                    id = Task.UpdateID(Of Core.EntityType)(id)
                    lst.Add(id)
                Next
                e.Value = String.Join(",", lst)
            Next

        End Sub

        Protected Sub UpdateColumnID(e As XElement)
            e.Value = ConvertID(e.Value)
        End Sub

        Private Sub UpdateCondition(parent As XElement)

            ' Nested conditions are walked recursively, so filters at any depth of the condition
            ' tree are updated.
            For Each con In parent.<q:Conditions>.<q:Items>.<q:Condition>
                UpdateCondition(con)
            Next

            For Each flt In parent.<q:Filters>.<q:Items>.<q:Filter>
                UpdateFilter(flt)
            Next

        End Sub

        Private Sub UpdateFilter(parent As XElement)

            ' Every filter must have an Id child, or First throws.
            Dim xe = parent.<q:Id>.First()
            Dim newID As String = ConvertID(xe.Value)
            xe.Value = newID

            ' IsSingleSelectID only knows ids that ConvertExtensionID flagged, which is why the id
            ' is converted first.
            If Task.IsSingleSelectID(newID) Then
                Dim opValue As String = GetString(parent.<q:Operator>)
                If opValue Is Nothing Then
                    Return
                End If

                Dim op As FilterOperator = opValue.ToEnum(Of FilterOperator)(True)
                Dim flag As Integer = &H30000
                ' Only operators with a bit of &H30000 set have their comma-separated values
                ' remapped as selection list item ids. Other operators leave the Value unchanged.
                If (CInt(op) And flag) = 0 Then
                    Return
                End If

                Dim xv = parent.<q:Value>.FirstOrDefault()
                If xv Is Nothing Then
                    Return
                End If

                Dim lst As List(Of Integer) = New List(Of Integer)()

                Dim items = xv.Value.Split(","c)
                For Each sid In items
                    Dim vid = CType(sid, Integer)
                    vid = Task.UpdateID(Of Core.Extensions.SelectionListItem)(vid)
                    lst.Add(vid)
                Next

                If lst.Count > 0 Then
                    xv.Value = String.Join(",", lst)
                End If

            End If


        End Sub

        Protected Function ConvertID(qcID As String) As String
            ' A column id that has already been converted is returned from the Task cache, so each
            ' exported id is mapped once and gives the same result every time.
            Dim colID = Task.GetColumnID(qcID)
            If colID IsNot Nothing Then Return colID

            Dim parts = New List(Of String)(qcID.Split("_"c))
            ' An id without an underscore is kept unchanged but is still cached.
            If parts.Count < 2 Then
                colID = qcID
            Else
                ' The second part decides the form. E.g. "d5_ext3_col7" has a Tag named "ext" and
                ' takes the extension path, while "d5_name" gives "d5" plus "_name".
                Dim tg = New Tag(parts(1))
                Select Case (tg.Name)
                    Case "ext"
                        colID = ConvertExtensionID(parts, tg)
                    Case Else
                        colID = ConvertBasicID(parts)
                End Select
            End If

            Task.SetColumnID(qcID, colID)
            Return colID
        End Function

        Private Function ConvertBasicID(parts As List(Of String)) As String
            Dim prefix = ConvertPrefix(parts(0))
            Dim suffix = ToSuffix(parts, 1)
            Return prefix & suffix
        End Function

        Private Function ConvertExtensionID(parts As List(Of String), ext As Tag) As String

            ' Basic ID.
            Dim prefix = ConvertPrefix(parts(0))

            ' Extension ID and Value (Optional)
            Dim value = String.Empty
            ' The extension form needs at least three parts, and both the ext and col parts need
            ' digits, or indexing or .Value throws.
            Dim colTag = New Tag(parts(2))
            Dim extID = Task.UpdateID(Of Core.Extensions.Extension)(ext.ID.Value)
            Dim colID = Task.UpdateID(Of Core.Extensions.ExtensionColumn)(colTag.ID.Value)
            ' A fourth part with digits, e.g. "x9", is remapped as a selection list item and keeps
            ' its letters. Any further parts are appended unchanged, while a fourth part without
            ' digits is appended as it stands.
            If parts.Count > 3 Then
                Dim valueTag = New Tag(parts(3))
                If valueTag.ID.HasValue Then
                    Dim valueID = Task.UpdateID(Of Core.Extensions.SelectionListItem)(valueTag.ID.Value)
                    value = String.Format("_{0}{1}{2}", valueTag.Name, valueID, If(parts.Count > 4, ToSuffix(parts, 4), String.Empty))
                Else
                    value = ToSuffix(parts, 3)
                End If
            End If

            ' Combined.
            Dim result = String.Format("{0}_ext{1}_col{2}{3}", prefix, extID, colID, value)
            ' The check uses the exported column number, not the remapped one, and marks the
            ' converted id for UpdateFilter.
            If Task.IsRegistered(Of Core.Extensions.SingleSelectListColumn)(colTag.ID.Value) Then
                Task.AddSingleSelectID(result)
            End If

            Return result
        End Function

        Private Function ConvertPrefix(prefix As String) As String
            Dim m As Match

            ' Prefix format: d[DefinitionID]ext[ExtensionID]col[ColumnID]ext[ExtensionID]col[ColumnID]
            m = REX_PREFIX_3.Match(prefix)
            If m.Success Then

                ' First extension.
                Dim defID As Integer = Integer.Parse(m.Groups(1).Value)
                ' The definition id is parsed but never remapped; only extension and column
                ' numbers go through UpdateID.
                Dim ext1ID As Integer = Integer.Parse(m.Groups(2).Value)
                Dim col1ID As Integer = Integer.Parse(m.Groups(3).Value)

                ' Second extension.
                Dim ext2ID As Integer = Integer.Parse(m.Groups(4).Value)
                Dim col2ID As Integer = Integer.Parse(m.Groups(5).Value)

                ' Update ids.
                ext1ID = Task.UpdateID(Of Core.Extensions.Extension)(ext1ID)
                col1ID = Task.UpdateID(Of Core.Extensions.ExtensionColumn)(col1ID)
                ext2ID = Task.UpdateID(Of Core.Extensions.Extension)(ext2ID)
                col2ID = Task.UpdateID(Of Core.Extensions.ExtensionColumn)(col2ID)

                ' Combined.
                Return String.Format("d{0}ext{1}col{2}ext{3}col{4}", defID, ext1ID, col1ID, ext2ID, col2ID)
            End If

            ' Prefix format: d[DefinitionID]ext[ExtensionID]col[ColumnID]
            m = REX_PREFIX_2.Match(prefix)
            If m.Success Then

                ' Only the matched text is rebuilt, so any characters before or after the match
                ' are not carried into the result.
                Dim defID As Integer = Integer.Parse(m.Groups(1).Value)
                Dim extID As Integer = Integer.Parse(m.Groups(2).Value)
                Dim colID As Integer = Integer.Parse(m.Groups(3).Value)

                ' Update ids.
                extID = Task.UpdateID(Of Core.Extensions.Extension)(extID)
                colID = Task.UpdateID(Of Core.Extensions.ExtensionColumn)(colID)

                ' Combined.
                Return String.Format("d{0}ext{1}col{2}", defID, extID, colID)
            End If

            ' Prefix format: d[DefinitionID]
            m = REX_PREFIX_1.Match(prefix)
            If m.Success Then
                Dim defId As Integer = Integer.Parse(m.Groups(1).Value)
                Return String.Format("d{0}", defId)
            End If

            ' A prefix that matches none of the patterns, i.e. without "d" and digits, is returned
            ' unchanged.
            Return prefix
        End Function

        Private Shared Function ToSuffix(parts As List(Of String), skip As Integer) As String
            ' When skip equals the count this returns a lone "_". The callers here only call it
            ' when more parts than skip exist.
            If skip > parts.Count Then Return String.Empty
            Return "_" & String.Join("_", parts.Skip(skip))
        End Function

        Protected Shared Function ToXML(src As IEnumerable(Of XElement)) As String

            ' Single base64 element is an XML document.
            Dim xe = src.FirstOrDefault()
            ' Returns Nothing for a missing or blank element, which makes the callers skip that
            ' section.
            If xe Is Nothing Then Return Nothing

            Dim s = xe.Value
            If String.IsNullOrWhiteSpace(s) Then Return Nothing

            Dim b = Convert.FromBase64String(s)
            ' The payload is decoded as UTF-16 (Encoding.Unicode), which is how the exported XML
            ' text is expected to be encoded.
            Return System.Text.Encoding.Unicode.GetString(b)

        End Function

        ' Nested Types

        Private NotInheritable Class Tag

            ''' <summary>
            ''' Splits a part into leading letters and optional digits: "ext12" gives Name "ext" and
            ''' ID 12, while "col" gives ID Nothing.
            ''' </summary>
            Private Shared ReadOnly REX As New Regex("([A-Za-z]+)([0-9]*)")

            Friend ReadOnly ID As Integer?
            Friend ReadOnly Name As String

            Friend Sub New(part As String)
                Dim m = REX.Match(part)
                ' If the part has no letters, Name and ID both stay Nothing.
                If m.Success Then
                    Name = m.Groups(1).Value
                    Dim value = m.Groups(2).Value
                    If Not String.IsNullOrWhiteSpace(value) Then
                        ID = Integer.Parse(value)
                    End If
                End If
            End Sub

        End Class

    End Class

End Namespace
