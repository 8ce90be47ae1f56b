' Rewrites canvas documents so that the built-in create-entity action on buttons, hyperlinks and
' image buttons stores its entity type as a typed ID labelled with the type's name. Execute loads
' every non-blank document through the base class, upgrades each inside a DataSession and saves
' the resulting XML. On failure it writes diagnostic files named by the document ID and rethrows,
' which ends the run; documents saved before that stay saved.
Imports Sydatra.Data
Imports Sydatra.Logging

Imports LorroZa.Core
Imports LorroZa.Core.Canvas
Imports LorroZa.Services.Canvas
Imports System.IO

Friend NotInheritable Class UpdateCanvasActionsV1
  Inherits CanvasAction

  Protected Overrides Sub Execute(dal As DAL, name As String)
    dal.InitSystemSetting()

    Dim docs As Dictionary(Of Guid, String) = LoadDocuments(dal)
    For Each kvp In docs
      Dim id = kvp.Key : Dim xml = kvp.Value

      Try
        Using New DataSession
          xml = UpgradeDocument(xml)

        End Using

      Catch ex As Exception
        ' xml is reassigned only when UpgradeDocument returns, so after a failure both files hold
        ' the original text; they are written to the working directory.
        File.WriteAllText($"!{id:D}-new.xml", xml)
        File.WriteAllText($"!{id:D}-old.xml", kvp.Value)
        Throw
      End Try

      ' Saving happens after the DataSession is disposed and uses a separate connection from the
      ' DAL.
      SaveDocument(dal, id, xml)
    Next
  End Sub

#Region " Update Actions "

  Private Function UpgradeDocument(xml As String) As String
    Dim content As DocumentContent = DocumentContent.FromXML(xml)

    For Each e In content.Elements
      UpgradeElement(e)
    Next

    ' The hash is recomputed after all element edits and before serialising.
    content.UpdateHash()
    Return DocumentContent.ToXML(content)
  End Function

  Private Sub UpgradeElement(e As Element)
    ' Matching is by exact runtime type name, so types with other names are left unchanged.
    Select Case e.GetType().Name
      Case "ButtonElement" : UpgradeAction(DirectCast(e, Common.ButtonElement).OnClick)
      Case "HyperlinkElement" : UpgradeAction(DirectCast(e, Common.HyperlinkElement).OnClick)
      Case "ImageButtonElement" : UpgradeAction(DirectCast(e, Common.ImageButtonElement).OnClick)
    End Select
  End Sub

  Private Sub UpgradeAction(action As Action)
    If action Is Nothing Then Exit Sub
    If String.IsNullOrWhiteSpace(action.PluginID) Then Exit Sub
    If String.IsNullOrWhiteSpace(action.ID) Then Exit Sub
    If action.Parameters Is Nothing Then Exit Sub

    ' The plugin ID is trimmed and lower-cased, so " BuiltIn " also matches.
    Select Case action.PluginID.Trim().ToLower()
      Case "builtin"
        UpgradeActionParameters(action, AddressOf UpgradeBuiltinParameter)
    End Select
  End Sub

  ''' <summary>
  ''' The action ID is normalised once and passed to task with each parameter whose name is not
  ''' blank.
  ''' </summary>
  Private Sub UpgradeActionParameters(action As Action, task As Action(Of String, ActionParameter))
    Dim actionID = action.ID.Trim().ToLower()

    For Each p In action.Parameters
      If String.IsNullOrWhiteSpace(p.Name) Then Continue For

      task(actionID, p)
    Next p
  End Sub

  Private Sub UpgradeBuiltinParameter(actionID As String, p As ActionParameter)
    Dim paramName = p.Name.Trim().ToLower()

    Select Case actionID
      Case "create-entity" : If paramName = "entitytypeid" Then UpgradeEntityTypeParameter(p)
    End Select
  End Sub

  ''' <summary>
  ''' Type becomes EntityType even when the value is cleared. Example: "12" parses, type 12 is
  ''' loaded, and Label and Value come from it. A value that still is not an integer after tag
  ''' replacement, or whose replacement throws, is cleared. If Load returns Nothing, Value keeps its
  ''' text.
  ''' </summary>
  Private Sub UpgradeEntityTypeParameter(p As ActionParameter)
    p.Type = ParameterType.EntityType
    Dim value As String = CStr(p.Value)

    If String.IsNullOrWhiteSpace(value) Then p.Value = Nothing : Exit Sub

    Dim id As Integer
    Dim entType As EntityType

    If Not Integer.TryParse(value, id) Then

      Try
        Dim session As New DataTags.DataTagSession(Nothing, Nothing, Nothing, Nothing)
        value = session.ReplaceTags(value)

      Catch ex As Exception
        p.Value = Nothing : Exit Sub

      End Try

      If Not Integer.TryParse(value, id) Then
        p.Value = Nothing : Exit Sub
      End If

    End If

    entType = EntityType.Load(id)
    If entType IsNot Nothing Then
      p.Label = entType.Name
      p.Value = entType.Id
    End If
  End Sub

#End Region

End Class
