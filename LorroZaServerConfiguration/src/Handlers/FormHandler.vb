' Rewrites the identifiers inside legacy form and panel canvas XML so they point at the records
' created by the current import, then loads the result into a canvas document. UpdateCanvas is the
' entry point. It serializes the source, moves the text into the current canvas namespace, and
' parses it. It then runs three passes over the root: element-level fixes, the root script, and
' system variables. Each pass rewrites values in place through Task.UpdateID, keyed by the record
' type the value refers to. Chart conditions are walked recursively, while element dispatch goes
' only one level deep.
Imports <xmlns="http://schemas.vendor.example/v6.0.0/canvas">
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports LorroZa.Core
Imports LorroZa.Core.Canvas

Namespace Handlers
   ''' <summary>
   ''' Represents the abstract base class for services that import forms and/or panels from the legacy database.
   ''' </summary>
   Friend MustInherit Class FormHandler
      Inherits ViewHandler

      Protected Sub New(task As ImportTask)
         MyBase.New(task)
      End Sub
      ''' <summary>
      ''' The document receives content only when ToXML returns a string; when it returns Nothing
      ''' the document is left as it was.
      ''' </summary>
      Protected Sub UpdateCanvas(doc As Core.Canvas.CanvasDocument, src As IEnumerable(Of XElement))

         Dim xml = ToXML(src)
         If xml Is Nothing Then Return

         'remove old namespace
         xml = xml.Replace("http://schemas.vendor.example/v5.2/Core", "http://schemas.vendor.example/v6.0.0/canvas")
         ' The namespace swap is done on the text before parsing because the XML axis queries
         ' below resolve against the imported v6.0.0 canvas default namespace. Elements still in
         ' the old namespace would match none of them and would pass through unchanged.
         Dim xdoc = XDocument.Parse(xml)
         Dim element = xdoc.Root

         UpdateElements(element)
         UpdateScript(element)
         UpdateVariables(element)

         ' The result is serialized with DisableFormatting, so no indentation or line breaks are
         ' added to the imported content.
         xml = xdoc.ToString(SaveOptions.DisableFormatting)
         doc.ImportContent(xml)
      End Sub
      Private Sub UpdateElements(parent As XElement)

         ' Only direct Element children of the parent's Elements node are visited; elements nested
         ' below them are not descended into. Any xsi:type not listed here is left unchanged.
         For Each e In parent.<Elements>.<Element>
            Dim name = e.@xsi:type
            Select Case name
               Case "BooleanField", "DateField", "DecimalField", "EntityField",
                    "Int32Field", "Int64Field", "MultiSelectField",
                    "SingleSelectField", "StringField", "UserField"
                  UpdateExtensionField(e)

               Case "BatchField", "EventHistoryView"
                  UpdateViewID(e)

               ' A FormButton carries its own Script/ScriptID, which is remapped the same way as
               ' the root script.
               Case "FormButton"
                  UpdateScript(e)


               Case "ButtonElement", "HyperlinkElement", "ImageButtonElement"
                  UpdateOnClick(e)

               Case "ReportElement"
                  UpdateReport(e)

               Case "ChartElement" 'Update props
                  UpdateChart(e)
            End Select
         Next
      End Sub
      ''' <summary>
      ''' Remaps the chart's template id, then its anchor and conditions, and finally the ColumnId
      ''' of every category, legend and value field.
      ''' </summary>
      Private Sub UpdateChart(chart As XElement)
         UpdateChartTemplateID(chart.<TemplateId>.FirstOrDefault())
         UpdateAnchor(chart.<Anchor>.FirstOrDefault())

         For Each e In chart.<Condition>
            UpdateChartCondition(e)
         Next
         For Each e In chart.<CategoryFields>.<CategoryField>.<ColumnId>
            UpdateColumnID(e)
         Next
         For Each e In chart.<LegendFields>.<LegendField>.<ColumnId>
            UpdateColumnID(e)
         Next
         For Each e In chart.<ValueFields>.<ValueField>.<ColumnId>
            UpdateColumnID(e)
         Next
      End Sub
      ''' <summary>
      ''' Integer.Parse throws on an empty or non-numeric TemplateId, unlike the TryParse-guarded
      ''' remappers. A malformed value therefore aborts the whole canvas update.
      ''' </summary>
      Private Sub UpdateChartTemplateID(e As XElement)
         If e Is Nothing Then Return
         ' update template id
         Dim id = Integer.Parse(e.Value)
         e.Value = Task.UpdateID(Of Core.Queries.QueryTemplate)(id).ToString()
      End Sub
      ''' <summary>
      ''' Conditions nest, and each Condition recurses into its child Conditions/Condition before
      ''' handling its own Filters, so filters at any depth are reached.
      ''' </summary>
      Private Sub UpdateChartCondition(parent As XElement)

         For Each element In parent.<Conditions>.<Condition>
            UpdateChartCondition(element)
         Next
         For Each e In parent.<Filters>.<Filter>
            UpdateChartFilter(e)
         Next
      End Sub
      Private Sub UpdateChartFilter(parent As XElement)

         ' First throws when a filter has no ColumnId, so that child is required. The converted id
         ' is written back before any further check.
         Dim e = parent.<ColumnId>.First()
         Dim id = ConvertID(e.Value)
         e.Value = id
         ' ** Need to convert Selection List Items
         If Not Task.IsSingleSelectID(id) Then Return

         Dim Op = GetString(parent.<Operator>)
         ' Selection-list values are remapped only when the operator name converts to a
         ' FilterOperator whose value has a bit of &H30000 set. A missing operator, or any other
         ' operator, leaves Value untouched.
         If Op Is Nothing OrElse (CInt(Op.ToEnum(Of Core.Queries.FilterOperator)(True)) And &H30000) = 0 Then Return

         Dim parm = parent.<Value>.FirstOrDefault()
         If parm Is Nothing Then Return

         Dim res As New List(Of Integer)()
         ' Value is a comma-separated list of legacy item ids, each looked up as a
         ' SelectionListItem. For example, "3,7" becomes "41,58" if 3 maps to 41 and 7 maps to 58.
         ' CInt throws on a blank or non-numeric part.
         For Each value In parm.Value.Split(","c)
            Dim oldId = CInt(value)
            res.Add(Task.UpdateID(Of Core.Extensions.SelectionListItem)(oldId))
         Next
         If res.Count > 0 Then
            parm.Value = String.Join(",", res)
         End If
      End Sub

      ' Form element field
      Private Sub UpdateExtensionField(field As XElement)

         ' This matches ColumnID exactly, since XML names are case-sensitive, unlike the chart's
         ' ColumnId. A missing or non-integer value is left as it is.
         Dim parent = field.<ColumnID>.FirstOrDefault()
         Dim id As Integer
         If parent IsNot Nothing AndAlso Integer.TryParse(parent.Value, id) Then
            parent.Value = Task.UpdateID(Of Core.Extensions.ExtensionColumn)(id).ToString()
         End If
      End Sub
      ' New Canvas Elements
      Private Sub UpdateOnClick(button As XElement)

         ' Each parameter must have a Type and a Value, because First throws if either is missing.
         ' Type selects the record kind to look up, and other types are skipped. The value is
         ' rewritten only when the mapped id differs; for example, Report "12" mapped to 40 is
         ' written as "40".
         For Each parm In button.<OnClick>.<Parameters>.<Parameter>
            Dim parmType = parm.<Type>.First().Value
            Dim parmValue = parm.<Value>.First().Value
            Select Case parmType
               Case "Report"
                  Dim id As Integer

                  If Int32.TryParse(parmValue, id) Then
                     Dim newId = Task.UpdateID(Of Core.Reports.ReportTemplate)(id)

                     If newId <> id Then
                        parm.<Value>.First().Value = newId.ToString()
                     End If
                  End If

               Case "RuleScript"
                  Dim id As Guid
                  If Guid.TryParse(parmValue, id) Then
                     Dim newId = Task.UpdateID(Of Core.Rules.RuleScript)(id)

                     If newId <> id Then
                        parm.<Value>.First().Value = newId.ToString()
                     End If
                  End If

               Case "EntityType"
                  Dim oldId As Integer
                  If Int32.TryParse(parmValue, oldId) Then
                     Dim newId = Task.UpdateID(Of Core.EntityType)(oldId)
                     If newId <> oldId Then
                        parm.<Value>.First().Value = newId.ToString()
                     End If
                  End If
            End Select
         Next
      End Sub

      Private Sub UpdateReport(report As XElement)

         Dim e = report.<ReportID>.FirstOrDefault()
         Dim id As Integer
         If e IsNot Nothing AndAlso Int32.TryParse(e.Value, id) Then
            e.Value = Task.UpdateID(Of Core.Reports.ReportTemplate)(id).ToString()
         End If
      End Sub
      Private Sub UpdateViewID(e As XElement)

         Dim p = e.<ViewID>.FirstOrDefault()
         Dim id As Integer
         If p IsNot Nothing AndAlso Integer.TryParse(p.Value, id) Then
            p.Value = Task.UpdateID(Of Core.Queries.View)(id).ToString()
         End If
      End Sub
      ''' <summary>
      ''' Called for the root and for each FormButton. Only the first Script/ScriptID is remapped,
      ''' and values that are not GUIDs stay as they are.
      ''' </summary>
      Private Sub UpdateScript(parent As XElement)

         Dim e = parent.<Script>.<ScriptID>.FirstOrDefault()
         Dim id As Guid
         If e IsNot Nothing AndAlso Guid.TryParse(e.Value, id) Then
            Dim newId = Task.UpdateID(Of Core.Rules.RuleScript)(id)
            If newId <> id Then
               e.Value = newId.ToString()
            End If
         End If
      End Sub
      Private Sub UpdateVariables(parent As XElement)

         For Each e In parent.<Variables>.<Variable>
            Dim source = GetString(e.<Source>)
            ' Only variables whose source is System carry a SystemVariableID. The source is
            ' compared without regard to case.
            If String.Equals(source, Services.Canvas.VariableSource.System.ToString(), StringComparison.OrdinalIgnoreCase) Then

               ' A System variable that has no SystemVariableID, or one that is not a GUID, is
               ' kept unchanged.
               Dim p = e.<SystemVariableID>.FirstOrDefault()
               Dim id As Guid
               If p IsNot Nothing AndAlso Guid.TryParse(p.Value, id) Then
                  Dim newId = Task.UpdateID(Of Core.Variables.SystemVariable)(id)
                  If newId <> id Then
                     p.Value = newId.ToString()
                  End If
               End If
            End If
         Next
      End Sub
   End Class
End Namespace
