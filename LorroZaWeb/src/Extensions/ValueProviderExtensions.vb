Imports System.Runtime.CompilerServices
Imports System.Web.Mvc

Namespace Extensions
    Public Module ValueProviderExtensions
        ''' <summary>
        ''' Reads a request value; with skipValidation False, ASP.NET's request validation applies
        ''' (HttpRequestValidationException on markup).
        ''' </summary>
        <Extension()>
        Public Function GetValidatedValue(provider As IValueProvider, key As String, skipValidation As Boolean) As ValueProviderResult
            Dim unvalidated = TryCast(provider, IUnvalidatedValueProvider)
            If unvalidated IsNot Nothing Then Return unvalidated.GetValue(key, skipValidation)
            Return provider.GetValue(key)
        End Function
    End Module
End Namespace
