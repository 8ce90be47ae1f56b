' Replaces the old event-history and process-manager forms on explorer folders with canvas forms
' that hold equivalent elements. Execute queries the affected folder IDs, then for each folder
' builds a canvas, fills it according to the old form type, deletes the old form and attaches the
' new one, all in one transaction per folder. If that attempt fails, the session is rebound and a
' second transaction gives the folder an empty canvas form instead. The layout helpers stack
' elements downward by passing a running Y offset by reference.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Xml.Linq

Imports Sydatra.Data
Imports Sydatra.Data.Entities

Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Canvas.Process
Imports LorroZa.Core.Canvas.Views
Imports LorroZa.Core.Explorer
Imports LorroZa.Services.Canvas

''' <summary>
''' Replaces obsolete forms with new canvases.
''' </summary>
Friend NotInheritable Class ConvertFormsV1
  Implements IDbxAction


#Region " Private Members "

  ''' <summary>
  ''' Margin used for the left X, the first Y and the right and bottom anchors of the generated
  ''' elements.
  ''' </summary>
  Private Const GAP As Integer = 10

#End Region

#Region " Public Methods "

  Public Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute
    Dim folders = QueryFolders()
    ' When no folder matches, the action returns before the system setting is initialised and
    ' before anything is logged.
    If folders.Count = 0 Then Exit Sub

    'safe to run this action twice if rolled back
    Log.Info("Converting Event History and Process Manager forms ...")
    dal.InitSystemSetting()

    For Each id As Integer In folders
      ' The recovery runs after the Try block rather than in Catch, so the failed transaction's
      ' Using has already been disposed.
      Dim errored = False

      Try
        Using New CoreTransaction
          Dim folder = ExplorerFolder.Load(id)
          Dim target = CanvasForm.Create()
          Dim content = target.Document.Content

          ' QueryFolders returns only these two types, so every folder gets one of the two
          ' layouts.
          Select Case folder.Form.FormType.CustomID
            Case "event.history" : UpgradeEventHistory(content)
            Case "process.manager" : UpgradeProcessManager(content)
          End Select

          'core bug !!
          CurrentSession.Delete(folder.Form)
          folder.Form = Nothing : CurrentSession.Flush()

          'update folder with new canvas form
          target.Persist()
          folder.Form = target : CurrentSession.Flush()
        End Using

      Catch ex As Exception
        errored = True
        ' The exception is logged only when debug logging is on; the warning with the folder name
        ' always comes from the fallback below.
        If LogFile.IsDebugEnabled Then LogFile.Warn("Failed to convert form to canvas.", ex)
      End Try

      If errored Then
        ' The fallback reloads the folder in a new transaction after the rebind, instead of
        ' reusing the objects from the failed attempt.
        SessionManager.RebindSession()
        Using New CoreTransaction
          Dim folder = ExplorerFolder.Load(id)

          Log.WarnFormat("Unable to convert form to canvas: {0} / {1}", folder.EntityType.Name, folder.Name)

          'core bug !!
          CurrentSession.Delete(folder.Form)
          folder.Form = Nothing : CurrentSession.Flush()

          'update folder with new canvas form
          Dim target = CanvasForm.Create()
          ' The empty canvas still gets its hash updated before it is persisted, as the converted
          ' contents do in the Upgrade methods.
          target.Document.Content.UpdateHash()

          target.Persist()
          folder.Form = target : CurrentSession.Flush()
        End Using
      End If
    Next id
  End Sub

#End Region

#Region " Private Methods "

  ''' <summary>
  ''' Results are grouped by form type and then ordered by folder ID; the query object is created
  ''' outside the transaction, but its results are listed inside it.
  ''' </summary>
  Private Function QueryFolders() As List(Of Integer)
    Dim sql As String = <![CDATA[
SELECT ef.[FolderID]
FROM [dbo].[Explorer_Folder] AS ef
INNER JOIN [dbo].[Form] AS f ON f.[FormID] = ef.[FormID]
INNER JOIN [dbo].[Form_Type] AS ft ON ft.[FormTypeID] = f.[FormTypeID]
WHERE ft.[CustomID] IN ('event.history', 'process.manager')
ORDER BY ft.[CustomID], ef.[FolderID];
]]>.Value

    Dim query = CurrentSession.CreateSQLQuery(sql, False)
    Using New CoreTransaction
      Return query.List(Of Integer).ToList()
    End Using
  End Function

  ''' <summary>
  ''' A single view at (10, 10) with right and bottom anchors of 10; its design is loaded before it
  ''' is added to the content.
  ''' </summary>
  Private Sub UpgradeEventHistory(content As DocumentContent)
    Dim view As New EventHistoryView With {.Scope = ElementContextScope.Entity}

    SetLocation(view, GAP, GAP)
    SetAnchor(view, GAP, GAP)

    view.LoadDesign()
    content.Elements.Add(view)
    content.UpdateHash()
  End Sub

  ''' <summary>
  ''' Trace with GAP 10: the state goes at y 10 (height 50), then y becomes 70; the view goes at 70
  ''' (height 120), then 200; the decisions go at 200 (height 150), then 360. This leaves a 10-unit
  ''' gap between elements.
  ''' </summary>
  Private Sub UpgradeProcessManager(content As DocumentContent)
    Dim y As Integer = GAP

    AddProcessState(content, y)
    AddProcessView(content, y)
    AddProcessDecisions(content, y)

    content.UpdateHash()
  End Sub

  Private Shared Sub AddProcessState(content As DocumentContent, ByRef y As Integer)
    Dim state As New ProcessState()

    state.Attributes("Orientation") = "horizontal"
    state.Attributes("ShowProcess") = "False"
    state.Attributes("ShowKey") = "True"
    state.Attributes("ShowStage") = "True"
    state.Attributes("ShowStatus") = "True"
    ' MinHeight and MaxHeight both equal the 50 passed to SetSize below.
    state.Attributes("MinHeight") = 50.ToString
    state.Attributes("MaxHeight") = 50.ToString

    ' Anchored on the right only; passing Nothing writes Nothing to AnchorBottom.
    SetAnchor(state, GAP, Nothing)
    SetLocation(state, GAP, y)
    SetSize(state, 300, 50)

    content.Elements.Add(state)
    y += 60
  End Sub

  Private Shared Sub AddProcessView(content As DocumentContent, ByRef y As Integer)
    Dim view As New ProcessView
    view.ShowKeys = True : view.ShowStages = False
    view.ShowVisitedKeys = False : view.ShowVisitedStages = False
    view.Attributes("ShowCurrentKey") = "True"

    SetAnchor(view, GAP, Nothing)
    SetLocation(view, GAP, y)
    SetSize(view, 300, 120)

    content.Elements.Add(view)
    y += 130
  End Sub

  Private Shared Sub AddProcessDecisions(content As DocumentContent, ByRef y As Integer)
    Dim decisions As New ProcessDecisions()

    ' The decisions element is the only process element with a bottom anchor.
    SetAnchor(decisions, GAP, GAP)
    SetLocation(decisions, GAP, y)
    SetSize(decisions, 300, 150)

    content.Elements.Add(decisions)
    y += 160
  End Sub

  ''' <summary>
  ''' Nullable arguments let a caller write Nothing into an anchor attribute instead of a number.
  ''' </summary>
  Private Shared Sub SetAnchor(e As Element, right As Integer?, bottom As Integer?)
    If bottom IsNot Nothing Then
      e.Attributes("AnchorBottom") = bottom.Value.ToString()
    Else
      e.Attributes("AnchorBottom") = Nothing
    End If

    If right IsNot Nothing Then
      e.Attributes("AnchorRight") = right.Value.ToString()
    Else
      e.Attributes("AnchorRight") = Nothing
    End If
  End Sub

  Private Shared Sub SetLocation(e As Element, x As Integer, y As Integer)
    e.Attributes("X") = x.ToString()
    e.Attributes("Y") = y.ToString()
  End Sub

  Private Shared Sub SetSize(e As Element, width As Integer, height As Integer)
    e.Attributes("Width") = width.ToString()
    e.Attributes("Height") = height.ToString()
  End Sub

#End Region

End Class
