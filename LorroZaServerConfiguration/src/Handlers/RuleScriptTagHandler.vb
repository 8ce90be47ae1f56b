' Creates rule script tags from the tag elements of the ruleScriptTags section. Each tag is built
' from its name, color and description and persisted in its own DataSession. No legacy id mapping
' is registered for tags.
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports Sydatra.Data
Imports LorroZa.Core.Rules

Namespace Handlers
    Friend NotInheritable Class RuleScriptTagHandler : Inherits ImportHandler

#Region " Constructors "

        Friend Sub New(ByVal task As ImportTask)
            MyBase.New(task)
        End Sub

#End Region

#Region " Methods "

        Friend Overrides Sub PreImport(ByVal root As XElement)
            PreImportCheck("SELECT * FROM [dbo].[Rule_Script_Tag]", "Found Rule Script Tags.")
        End Sub

        Friend Overrides Sub Import(ByVal root As XElement)
            If root.<ruleScriptTags>.<tag>.Any() Then
                AddInfo("Importing Rule Script Tags ...")

                For Each e In root.<ruleScriptTags>.<tag>
                    Using New DataSession()
                        Me.ImportTag(e)
                    End Using
                Next
            End If
        End Sub

        ''' <summary>
        ''' Creates a Rule Script instance and configure.
        ''' </summary>
        Private Sub ImportTag(ByVal e As XElement)
            Dim name As String = e.@name
            Me.SetAction("Importing Rule Script Tag: {0} ...", name)

            ' Name and color come straight from attributes, so a missing attribute passes Nothing.
            Dim item As New RuleScriptTag(name) With {
                .Color = e.@color,
                .Description = GetString(e.<desc>)}

            item.Persist()
        End Sub

#End Region

    End Class
End Namespace
