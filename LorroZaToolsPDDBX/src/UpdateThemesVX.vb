' Applies updated base theme colors from an embedded XML resource to the themes stored in the
' database. Execute loads the document and passes each themes/theme element to the XElement
' overload of UpdateTheme. That overload finds the stored theme by its id attribute, parses the
' old and new color sets, and hands them to the overload that edits the theme's Colors. A color is
' replaced only while it still equals the old base value, so colors a user has changed are kept.
' Colors that appear only in the new set are then added.
Imports System.Xml
Imports System.Xml.Linq
Imports Sydatra
Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Logging
Imports LorroZa.Core.Themes

''' <summary>
''' Updates theme data colors to match base theme updates.
''' </summary>

Friend NotInheritable Class UpdateThemesVX
    Implements IDbxAction

#Region " Constructor "

    Public Sub New()
        Me.Log = LogManager.GetLogger(Of UpdateThemesVX)()
    End Sub

#End Region

#Region " Consts "

#End Region

#Region " Private fields "

    Private ReadOnly Log As ILog
#End Region

#Region " Public methods "

    ''' <summary>
    ''' Executes the action.
    ''' </summary>
    ''' <param name="dal">The data access layer for the source database.</param>
    ''' <param name="name">The action name.</param>

    Public Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute

        Dim doc = LoadDocument()

        Using session = New DataSession()

            For Each e In doc.Root.Elements("themes").Elements("theme")
                UpdateTheme(e)
            Next

        End Using

    End Sub

#End Region

#Region " Private methods "

    ''' <summary>
    ''' Skips the element without logging when the id is blank, when no theme has that custom ID, or
    ''' when the old or new child element is missing.
    ''' </summary>
    Private Sub UpdateTheme(e As XElement)

        Dim id = e.@id
        If String.IsNullOrWhiteSpace(id) Then Return

        Dim target = Theme.LoadByCustomID(id)
        If target Is Nothing Then Return

        Dim oldStr = e.Elements("old").GetString(Nothing)
        If oldStr Is Nothing Then Return

        Dim newStr = e.Elements("new").GetString(Nothing)
        If newStr Is Nothing Then Return

        Dim oldVals = ThemeColorValues.Parse(oldStr)
        Dim newVals = ThemeColorValues.Parse(newStr)

        UpdateTheme(target, oldVals, newVals)

    End Sub

    Private Sub UpdateTheme(theme As Theme,
                            oldVals As ThemeColorValues,
                            newVals As ThemeColorValues)

        Log.InfoFormat("Updating {0} Theme ...", theme.Name)

        For Each pair In oldVals

            Dim value As String = Nothing
            If theme.Colors.TryGetValue(pair.Key, value) Then

                ' The comparison is exact and case-sensitive. With an old accent of #112233 and a
                ' new accent of #445566, a theme whose accent is #112233 becomes #445566, while a
                ' theme at #000000 keeps its value. A key that matches here but is absent from the
                ' new set is left as it is.
                If String.Equals(value, pair.Value) Then

                    Dim baseValue As String = Nothing
                    If newVals.TryGetValue(pair.Key, baseValue) Then
                        theme.Colors(pair.Key) = baseValue
                    End If

                End If

            End If

        Next

        ' This pass runs after the replacement pass and only adds keys the theme lacks, so it
        ' never overwrites a value.
        For Each pair In newVals
            If Not theme.Colors.ContainsKey(pair.Key) Then
                theme.Colors(pair.Key) = pair.Value
            End If
        Next

    End Sub

    Private Shared Function LoadDocument() As XDocument
        ' Resolves to the resource path UpdateThemesVX.xml.
        Return LoadDocument(System.IO.Path.ChangeExtension("UpdateThemesVX", ".xml"))
    End Function

    Private Shared Function LoadDocument(path As String) As XDocument
        Using input = Internals.ResourceLoader.GetStream(Of DbxObject)(path)
            Using reader = XmlReader.Create(input)
                Return XDocument.Load(reader)
            End Using
        End Using
    End Function

#End Region

End Class
