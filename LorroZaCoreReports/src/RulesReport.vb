' Builds an HTML report by running a cached rule set against an entity context and passing the
' HTML the rules produce through the template processor. GenerateReport first fetches the compiled
' rule set by script id and name. It then builds an EntityContext from the context values and
' ContextID, executes the rules, records the variable values as report values, attaches them as
' JSON under "$values" and applies the template. Each stage catches its own exceptions and returns
' an HTML paragraph naming that stage, so callers get markup rather than an exception.
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Canvas.Common
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports Sydatra.Core.Extensions
Imports System.Text
Imports LorroZa.Core.Security
Imports Newtonsoft.Json.Linq

Public NotInheritable Class RulesReport
    Inherits HtmlReport

    Friend Sub New(report As ReportTemplate)
        MyBase.New(report)
    End Sub

    Public Overrides Function GenerateReport() As String
        If Report.Script Is Nothing Then Return GetErrorMessage("Rule Script not found.")

        Dim ruleSet As RuleSet

        Try
            ruleSet = RuleSetCache.GetRuleSet(Report.Script.Id, Report.Script.Name)
        Catch ex As RuleException
            If Log.IsDebugEnabled Then Log.Warn("Failed to compile rules.", ex)
            Return GetErrorMessage("Failed to compile rules:", ex)
        Catch ex As Exception
            If Log.IsDebugEnabled Then Log.[Error]("Failed to compile rules.", ex)
            Return GetErrorMessage("Failed to compile rules:", ex)
        End Try

        ' A cache lookup that yields no rule set gives an empty report, not an error message.
        If ruleSet Is Nothing Then Return String.Empty

        ' A missing ContextID becomes the default value 0 through GetValueOrDefault.
        Dim etx = New EntityContext(New EntityContextArgs With {
                                        .Context = GetContextValues(),
                                        .EntityID = ContextID.GetValueOrDefault(),
                                        .IsReport = True})

        Try
            ruleSet.Execute(etx)
        Catch ex As RuleException
            If Log.IsDebugEnabled Then Log.Warn("Failed to execute rules.", ex)
            Return GetErrorMessage("Failed to execute rules:", ex)
        Catch ex As Exception
            If Log.IsDebugEnabled Then Log.Error("Failed to execute rules.", ex)
            Return GetErrorMessage("Failed to execute rules:", ex)
        End Try

        Try
            ' This runs before the blank-HTML check, so report values are stored even when the
            ' report itself comes back empty.
            AddReportValues(etx)
            Dim html = etx.GetReport()

            If String.IsNullOrWhiteSpace(html) Then Return String.Empty

            ' "$values" is attached only for non-blank HTML, and before Apply, so it is in place
            ' on etx when the template is applied.
            AddContextValues(etx)

            html = Templating.TemplateProcessor.Apply(html, etx)

            Return html
        Catch ex As Exception
            If Log.IsDebugEnabled Then Log.Error("Failed to process report.", ex)
            Return GetErrorMessage("Failed to process report:", ex)
        End Try
    End Function

    ''' <summary>
    ''' Copies every entry of etx.Values into a JObject and keeps null values as null tokens. If
    ''' ReportJSON is missing it is created first. If ReportJSON already holds a "$values" property,
    ''' JObject.Add throws, and GenerateReport turns that into a "Failed to process report" message.
    ''' </summary>
    Private Sub AddContextValues(etx As EntityContext)
        If etx.ReportJSON Is Nothing Then
            etx.ReportJSON = New JObject
        End If

        Dim vals = New JObject

        For Each kvp In etx.Values
            If kvp.Value IsNot Nothing Then
                vals.Add(kvp.Key, JToken.FromObject(kvp.Value))
            Else
                vals.Add(kvp.Key, Nothing)
            End If
        Next

        etx.ReportJSON.Add("$values", vals)
    End Sub

    ''' <summary>
    ''' Builds a new collection keyed by variable name and hands it to SetReportValues. Scalar
    ''' variables get a plain type name, while lists get an "array:" prefix, so a list of Decimal is
    ''' reported as "array:decimal".
    ''' </summary>
    Private Sub AddReportValues(etx As EntityContext)
        Dim values = New ReportValueCollection
        Dim val As ReportValueDTO

        For Each variable In etx.GetContextVariables
            val = New ReportValueDTO With {
                .Value = etx.Values.GetValue(variable.Key),
                .ValueType = GetValueType(variable.Value)
            }

            values(variable.Key) = val
        Next

        For Each variable In etx.GetContextLists
            val = New ReportValueDTO With {
            .Value = etx.Values.GetValue(variable.Key),
            .ValueType = "array:" & GetValueType(variable.Value)
        }

            values(variable.Key) = val
        Next

        SetReportValues(values)
    End Sub

    ''' <summary>
    ''' Maps a rule DataType to the lowercase name used in report values, and any type not listed
    ''' gives "unknown".
    ''' </summary>
    Private Function GetValueType(dataType As DataType) As String
        Select Case dataType
            Case dataType.Boolean
                Return "boolean"

            Case dataType.Date
                Return "date"

            Case Internals.DataType.Decimal
                Return "decimal"

            ' Long is reported as "integer" too.
            Case Internals.DataType.Integer,
                Internals.DataType.Long
                Return "integer"

            Case Internals.DataType.String
                Return "string"

            Case Else
                Return "unknown"

        End Select
    End Function

    Private Function GetErrorMessage(text As String) As String
        Dim sb As New StringBuilder
        sb.Append("<p style=""margin: 8px;"">")
        sb.Append(text)
        sb.Append("<p/>")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Used for non-rule failures and places the exception message after two line breaks.
    ''' </summary>
    Private Function GetErrorMessage(text As String, ex As Exception) As String
        Dim sb As New StringBuilder
        sb.Append("<p style=""margin: 8px;"">")
        sb.Append(text)
        sb.Append("<br/><br/>")
        sb.Append(ex.Message)
        sb.Append("<p/>")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' VB picks this overload whenever the caught variable is typed RuleException. It lists each
    ''' tag as a humanized key and its value, one per line.
    ''' </summary>
    Private Function GetErrorMessage(text As String, ex As RuleException) As String
        Dim sb As New StringBuilder
        sb.Append("<p style=""margin: 8px;"">")
        sb.Append(text)
        sb.Append("<br/><br/>")
        sb.Append(ex.Message)
        sb.Append("<br/><br/>")

        For Each kvp In ex.Tags
            sb.Append(kvp.Key.Humanize())
            sb.Append(": ")
            sb.Append(kvp.Value)
            sb.Append("<br/>")
        Next

        ' Only administrators get a link that opens the rule script editor in the window named by
        ' Application.ManageID.
        If (User.GetCurrentUser.IsAdmin(Nothing)) Then
            ' Report.Script is non-null here because GenerateReport returns early when it is
            ' Nothing, and it is the only caller.
            Dim url = $"{Application.VirtualPath}/manage#/module/rule-script-editor/{Report.Script.Id}"
            sb.Append("<br/>")
            sb.AppendFormat("<a href=""{0}"" target=""{1}"">Open Rule Script</a>", url, Application.ManageID)
        End If

        sb.Append("<p/>")

        Return sb.ToString()
    End Function

End Class
