Imports Sydatra.Logging

''' <summary>
''' Represents the base class for all service contract implementations.
''' </summary>
''' <typeparam name="TContract">The type of the contract.</typeparam>
''' <typeparam name="TService">The type of the service.</typeparam>
Public MustInherit Class ServiceHost(Of TContract, TService As {New, TContract})
	Implements IServiceHost

	''' <summary>
	''' Gets the logger.
	''' </summary>
	Protected Shared ReadOnly Log As ILog = LogManager.GetLogger(Of TService)()

	''' <summary>
	''' The type of service contract.
	''' </summary>
	Public ReadOnly Property Contract As Type Implements IServiceHost.Contract
		Get
			' This is the contract interface, not the implementing type. The TService
			' constraint makes every implementation also implement TContract.
			Return GetType(TContract)
		End Get
	End Property

	''' <summary>
	''' Creates a new instance.
	''' </summary>
	Protected Sub New()
	End Sub

	''' <summary>
	''' Initializes the service.
	''' </summary>
	Protected Overridable Sub InitService() Implements IServiceHost.InitService
	End Sub

End Class
