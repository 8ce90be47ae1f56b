' Imports extensions, each with its typed columns, from "ext" elements under "extensions", and
' later updates them. Each extension is created in its own data session. Once all are persisted,
' ExtensionSQL.UpdateViews runs once in a final session. The update pass reloads extensions and
' columns by their XML ids and refreshes the views of reference columns through UpdateView,
' inherited from ViewHandler.
Imports System.Xml.Linq

Imports Sydatra.Data
Imports Sydatra.Data.CurrentSession
Imports Sydatra.Data.Entities

Imports LorroZa.Core.Extensions
Imports LorroZa.Server.Configuration.ImportHandler

Namespace Handlers
Friend NotInheritable Class ExtensionHandler
	Inherits ViewHandler

#Region " Constructors "

    Friend Sub New(ByVal task As ImportTask)
        MyBase.New(task)
    End Sub

#End Region

#Region " Overrides Methods "

	Friend Overrides Sub PreImport(ByVal root As XElement)
		Dim sql = "SELECT * FROM [dbo].[Extension]"
		PreImportCheck(sql, "Found Extensions.")
	End Sub

	Friend Overrides Sub Import(ByVal root As XElement)
		' Nothing is created, and UpdateViews is not called, when there are no ext elements.
		If root.Elements("extensions").Elements("ext").Any Then
			AddInfo("Importing Extensions ...")
			For Each e As XElement In root.Elements("extensions").Elements("ext")
				Using ds As New DataSession
					ImportExtension(e)
				End Using
			Next

			Using ds As New DataSession
				ExtensionSQL.UpdateViews()
			End Using
		End If
	End Sub

	Friend Overrides Sub Update(ByVal root As XElement)
		' The message is logged even when no ext elements exist.
		AddInfo("Updating Extensions ...")
		For Each e As XElement In root.Elements("extensions").Elements("ext")
			Using ds As New DataSession
				UpdateExtension(e)
			End Using
		Next
	End Sub

#End Region

#Region " Private Methods "

  ''' <summary>
  ''' The extension is persisted before its custom ID and columns are added. Its id is registered
  ''' last, after all columns.
  ''' </summary>
  Private Sub ImportExtension(ByVal e As XElement)
		' Get Details and create Extension
    Dim name = GetString(e.Elements("name"))
    Dim desc = GetString(e.Elements("desc"))
    SetAction("Creating Extension: {0} ...", name)
    Dim ext As New Extension(name, desc)
    If Not String.IsNullOrWhiteSpace(e.@dbn) Then ext.SetTableName(e.@dbn)
    ' IsList is given False, so the extension is not a list when the list attribute is absent.
    ext.IsList = ImportHandler.ParseBoolean(e.@list, False)

		' Persist
    ext.Persist()

		' Add Custom ID
    If Not String.IsNullOrWhiteSpace(e.@cid) Then ext.SetCustomId(e.@cid, False)

		' Import Columns
		For Each x In e.Elements("col")
			ImportColumn(ext, x)
		Next

		' Register ID
		Dim id As Integer = Integer.Parse(e.@id)
		Task.RegisterID(Of Extension)(id, ext.Id)
	End Sub

  ''' <summary>
  ''' The type-specific branches are exclusive and checked in order: Boolean, then Constrainable,
  ''' then ListColumn. A column matching an earlier branch never receives the later settings.
  ''' </summary>
  Private Sub ImportColumn(ByVal ext As Extension, ByVal e As XElement)
    ' Get Details
    Dim name = GetString(e.Elements("name"))
    Dim desc = GetString(e.Elements("desc"))

    If Log.IsDebugEnabled Then Log.DebugFormat("Adding Column: {0} ...", name)
    Dim type = ExtensionColumnType.Load(e.@type)
    If type Is Nothing Then FailTask(String.Format("Unknown Extension Column Type: {0}", e.@type))

    Dim col = type.CreateColumn(name, desc)
    If Not String.IsNullOrWhiteSpace(e.@dbn) Then col.SetColumnName(e.@dbn)
    col.IsReadOnly = ImportHandler.ParseBoolean(e.@readonly, False)
    col.Tooltip = GetString(e.Elements("tip"))

    ' Check for Local Type Variants
    If TypeOf col Is BooleanColumn Then
      Dim bcol = CType(col, BooleanColumn)
      If Not String.IsNullOrWhiteSpace(e.@icon) Then bcol.Icon = e.@icon
      If Not String.IsNullOrWhiteSpace(e.@label) Then bcol.Label = e.@label
    ElseIf TypeOf col Is Constrainable Then
      Dim colC = CType(col, Constrainable)
      ' Min and Max receive the raw attribute strings, so they are Nothing when the attributes are
      ' absent.
      colC.Min = e.@min
      colC.Max = e.@max
      If TypeOf col Is Formattable AndAlso Not String.IsNullOrWhiteSpace(e.@format) Then
        CType(col, Formattable).Format = e.@format
      End If
      If TypeOf col Is DecimalColumn Then
        Dim scale = ParseInteger(e.@scale)
        If scale IsNot Nothing Then
          With CType(col, DecimalColumn)
            ' The current DataSize is kept and only the scale changes. For scale="2", the call is
            ' SetSizeAndScale(DataSize, 2).
            .SetSizeAndScale(.DataSize, CInt(scale))
          End With
        End If
      End If
    ElseIf TypeOf col Is ListColumn Then
      Dim i = ParseInteger(e.@list)
      ' The list attribute is an XML id of a selection list, resolved through the task.
      If i IsNot Nothing Then CType(col, ListColumn).SetList(Task.LoadSelectionList(CInt(i)))
    End If

    ' Add Column to Extension
    ext.Columns.Add(col)

    ' Add Custom ID
    If Not String.IsNullOrWhiteSpace(e.@cid) Then col.SetCustomId(e.@cid, False)

    ' Set Unique
    If col.IsUniqueAllowed AndAlso ImportHandler.ParseBoolean(e.@unique, False) Then col.SetUnique(True)

    ' Register ID
    Dim id = Integer.Parse(e.@id)
    ' The same id pair is registered under ExtensionColumn for every column. Single-select list
    ' columns are also registered under SingleSelectListColumn, so lookups by either type resolve.
    Task.RegisterID(Of ExtensionColumn)(id, col.Id)
    If TypeOf col Is SingleSelectListColumn Then
      Task.RegisterID(Of SingleSelectListColumn)(id, col.Id)
    End If
	End Sub

	Private Sub UpdateExtension(ByVal e As XElement)
    ' Get Object
    Dim id = Integer.Parse(e.@id)
    Dim ext = Task.LoadExtension(id)
    For Each c As XElement In e.Elements("col")
      UpdateColumn(ext, c)
    Next
  End Sub

  ''' <summary>
  ''' Reference columns are the only ones changed here; their view is updated from the column
  ''' element.
  ''' </summary>
  Private Sub UpdateColumn(ByVal ext As Extension, ByVal e As XElement)
    ' Get Object
    Dim id = Integer.Parse(e.@id)
    Dim col = Task.LoadExtensionColumn(id)

    'Update Views
    If TypeOf col Is ReferenceColumn Then UpdateView(CType(col, ReferenceColumn).View, e)
  End Sub

#End Region

End Class
End Namespace
