' Creates named expressions from "exp" elements under "expressions". PreImport passes a query over
' the Expression table to PreImportCheck. Import then builds every expression inside a single
' shared data session.
Imports System.Xml.Linq
Imports Sydatra.Data
Imports Sydatra.Data.CurrentSession
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Expressions
Imports LorroZa.Server.Configuration.ImportHandler

Namespace Handlers
''' <summary>
''' Imports Expressions configuration
''' </summary>
Friend NotInheritable Class ExpressionHandler
	Inherits ImportHandler

#Region " Constructors "

    Friend Sub New(ByVal task As ImportTask)
        MyBase.New(task)
    End Sub

#End Region

#Region " Overrides Methods "

	Friend Overrides Sub PreImport(ByVal root As XElement)
		Dim sql = "SELECT * FROM [dbo].[Expression]"
		PreImportCheck(sql, "Found Expressions.")
	End Sub

	Friend Overrides Sub Import(ByVal root As XElement)
		If root.Elements("expressions").Elements("exp").Any Then
        AddInfo("Importing Expressions ...")
				' Unlike the folder and extension handlers, all expressions share one session.
				Using ds As New DataSession
					For Each e As XElement In root.Elements("expressions").Elements("exp")
						ImportExpression(e)
					Next
				End Using
		End If
	End Sub

#End Region

#region " Private Methods "

  ''' <summary>
  ''' No XML id is registered. Folders refer to expressions through NamedExpression.Load with their
  ''' nex attribute instead.
  ''' </summary>
  Private Sub ImportExpression(e As XElement)
    Dim name = e.@name
    Dim desc = GetString(e.Elements("desc"))
    Dim txt = GetString(e.Elements("text"))
    SetAction("Creating Expression: {0} ...", name)
    Dim obj As New NamedExpression(name, desc, txt)
    obj.Persist()
  End Sub

#End Region

End Class
End Namespace
