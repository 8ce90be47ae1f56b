''' <summary>
''' Holds shared constants for the core assembly, such as its XML namespace.
''' </summary>
Module CoreConstants

#Region " Namespaces "
    Friend Const CoreNamespace As String = "http://schemas.example/v5.2/Core"
#End Region

End Module
