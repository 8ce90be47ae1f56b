''' <summary>
''' Marker on a controller class or action that makes LicenseCheck skip its license query.
''' </summary>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method)>
Public Class IgnoreLicenseCheck
    Inherits Attribute
End Class
