Namespace Security

	''' <summary>
	''' Windows is 0, the default value, so an unset mode reads as Windows.
	''' </summary>
	Public Enum AuthenticationMode
      Windows
      Local
      AzureAD
      ' The same modes under the other names that the callers use.
      [Default] = Windows
      Azure = AzureAD
      LocalAccounts = Local
      INT = Windows
      EXT = Local
      GUEST = 3
   End Enum

End Namespace
