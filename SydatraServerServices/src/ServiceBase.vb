' Base for services that log under the concrete service's name and run their InitService override
' at most once per contract type, however many instances call IService.InitService.
Imports Sydatra.Logging

Public MustInherit Class ServiceBase(Of TContract, TService As {New, TContract}) : Implements IService

	''' <summary>
	''' Shared fields of a generic class exist separately for each TContract and TService pair.
	''' </summary>
	Private Shared ReadOnly Contracts As New HashSet(Of Type)
	Protected Shared ReadOnly Log As ILog = LogManager.GetLogger(Of TService)()

	Public ReadOnly Property Contract As Type
		Get
			Return GetType(TContract)
		End Get
	End Property

	Protected Sub New()
	End Sub

	Private Sub IService_InitService() Implements IService.InitService
		SyncLock Contracts
			If Not Contracts.Contains(Contract) Then
				InitService()
				' Added only after InitService returns, so an override that throws is retried on
				' the next call.
				Contracts.Add(Contract)
			End If
		End SyncLock
	End Sub

	Protected Overridable Sub InitService()
		' Intended to be overriden, do nothing
	End Sub

End Class
