''' <summary>
''' Gives callers one initialization entry point for any service, whatever its concrete type.
''' </summary>
Public Interface IService

	Sub InitService()

End Interface
