' Upgrade step that loads every canvas document and recomputes the hash of its content, doing all
' reads and updates within one session and one transaction; the interface entry point simply
' forwards to Execute.
Imports System.Collections.Generic
Imports System.Linq
Imports Sydatra.Core
Imports Sydatra.Core.Internals
Imports log4net
Imports NHibernate


Imports LorroZa.Core.Canvas

''' <summary>
''' Canvas version 4 upgrade code.
'''
''' Updates the hash of every canvas document.
''' </summary>
Friend NotInheritable Class CanvasV4
    Implements IDbxAction

#Region "Static Data"

    Private Shared ReadOnly Log As ILog = log4net.LogManager.GetLogger(GetType(CanvasV4))

#End Region

#Region "Public Methods"

    Friend Sub Execute(dal As DAL, name As String)
        Using New CoreSession()
            ' The transaction is nested inside the session, so the document query and every hash
            ' update run within both.
            Using New CoreTransaction()
                For Each document In ListDocuments()
                    If Log.IsDebugEnabled Then Log.DebugFormat("Upgrading {0} ...", document.Id)

                    document.Content.UpdateHash()
                Next
            End Using
        End Using
    End Sub

#End Region

#Region "Helper Methods"

    Private Function ListDocuments() As IEnumerable(Of CanvasDocument)
        ' The HQL query returns all canvas documents as one fully loaded list before the loop
        ' starts.
        Return CurrentSession.CreateQuery("from CanvasDocument").List(Of CanvasDocument)()
    End Function

#End Region

#Region "IDbxAction Implementation"

    Private Sub IDbxAction_Execute(dal As DAL, name As String) Implements IDbxAction.Execute
        ' The explicit interface member forwards here, so code in this assembly can also call
        ' Execute directly.
        Execute(dal, name)
    End Sub

#End Region

End Class
