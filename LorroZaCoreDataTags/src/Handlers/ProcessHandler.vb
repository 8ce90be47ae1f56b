' Resolves data-tag segments about the process attached to an entity and builds audit queries over
' process history. GetData returns the process name or a property picked by the next key,
' formatting dates and users through FormatDate and GetUserData. Other keys go to the base
' GetData; the key, stage, status and decision handlers are registered in the constructor.
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports System.Text
Imports Sydatra.Data.Entities
Imports Sydatra.Logging
Imports LorroZa.Core.Processes

Namespace Handlers

	Friend NotInheritable Class ProcessHandler
		Inherits DataTagHandler(Of ProcessHandler)

		Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of ProcessHandler)()

		Protected Overrides ReadOnly Property Keys() As IEnumerable(Of String)
			Get
				Return {"proc", "process"}
			End Get
		End Property

		Public Sub New()
			Register(DataTagHandler(Of ProcessKeyHandler).Instance)
			Register(DataTagHandler(Of ProcessStageHandler).Instance)
			Register(DataTagHandler(Of ProcessStatusHandler).Instance)
			Register(DataTagHandler(Of ProcessDecisionHandler).Instance)
		End Sub

		Public Overrides Function GetData(ByVal path As DataTagPath) As Object
			' Without an entity this segment is skipped and the next one is resolved by the base,
			' so handlers given an explicit ID can still answer.
			If path.Entity Is Nothing Then
				Return MyBase.GetData(path.GetNext())
			End If

			Dim proc As EntityProcess = path.Entity.Process
			If proc Is Nothing Then Return Nothing

			If Not path.HasNext Then
				Return proc.Process.Name
			End If

			path = path.GetNext()

			Select Case path.Key
				Case "id"
					Return proc.Process.Id
				Case "name"
					Return proc.Process.Name
				Case "description", "desc"
					Return proc.Process.Description
				Case "created.date", "crdate", "crd"
					Return FormatDate(path, proc.CreatedDate)
				Case "created.user", "cruser", "cru"
					Return GetUserData(path, proc.CreatedBy)
				Case "changed.date", "chdate", "chd"
					Return FormatDate(path, proc.ChangedDate)
				Case "changed.user", "chuser", "chu"
					Return GetUserData(path, proc.ChangedBy)
				Case Else
					Return MyBase.GetData(path)
			End Select
		End Function

		''' <summary>
		''' Builds a one-row query over [log].[Entity_Process] filtered by entity :eid and by stage
		''' or status :sid. When user is set it selects the changing user's name, falling back to
		''' the creator; otherwise it selects the change date, falling back to creation. When first
		''' is set it takes the earliest AuditDate, otherwise the latest. For example, first=True,
		''' stage=False, user=False gives "SELECT TOP 1 ISNULL(ep.[RowChangedDate],
		''' ep.[RowCreatedDate]) FROM ... AND [ProcessStatusId] = :sid ORDER BY ep.[AuditDate] ASC".
		''' </summary>
		Friend Shared Function GetAuditSQL(ByVal first As Boolean, ByVal stage As Boolean, ByVal user As Boolean) As String
			Dim sb As StringBuilder = New StringBuilder()

			sb.Append("SELECT TOP 1 ")
			If user Then
				sb.AppendLine("u.[Name]")
			Else
				sb.Append("ISNULL(ep.").Append("[RowChangedDate]")
				sb.Append(", ep.").Append("[RowCreatedDate]").AppendLine(")")
			End If

			sb.Append("FROM ").Append("[log]")
			sb.AppendLine(".[Entity_Process] AS ep")

			If user Then
				sb.Append("LEFT JOIN [Identity] AS u ON u.[Name] = ")
				sb.Append("ISNULL(ep.").Append("[RowChangedBy]")
				sb.Append(", ep.").Append("[RowCreatedBy]").AppendLine(")")
			End If

			sb.AppendLine("WHERE ep.[EntityId] = :eid")
			If stage Then
				sb.AppendLine("AND [ProcessStageId] = :sid")
			Else
				sb.AppendLine("AND [ProcessStatusId] = :sid")
			End If

			sb.Append("ORDER BY ep.").Append("[AuditDate]")
			If first Then
				sb.Append(" ASC")
			Else
				sb.Append(" DESC")
			End If

			Dim sql As String = sb.ToString()
			If Log.IsDebugEnabled Then
				Log.DebugFormat("SQL = [{0}]", sql)
			End If
			Return sql
		End Function

	End Class

End Namespace
