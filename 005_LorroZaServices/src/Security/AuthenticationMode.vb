Namespace Security

	''' <summary>
	''' Windows is 0, the default value, so an unset mode reads as Windows.
	''' </summary>
	Public Enum AuthenticationMode
      Windows
      Local
      AzureAD
   End Enum

End Namespace
