' Base attribute for feature metadata; its TypeId is hidden from Json.NET serialization.
Imports Newtonsoft.Json

Public Class FeatureAttribute
    Inherits Attribute
    <JsonIgnore>
    Public Overrides ReadOnly Property TypeId As Object
        Get
            Return MyBase.TypeId
        End Get
    End Property
End Class
