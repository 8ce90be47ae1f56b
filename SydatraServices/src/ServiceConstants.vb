''' <summary>
''' Service and data contracts take their namespace from this value, so changing it renames
''' every contract on the wire.
''' </summary>
Public Module ServiceConstants

    '''
    ''' The namespace for all Sydatra services and their types.
    '''
    Public Const ServicesNamespace As String = "http://schemas.vendor.example/v5.3.0/services"

End Module
