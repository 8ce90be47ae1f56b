Imports System.Runtime.Serialization

Namespace Licensing

    ''' <summary>
    ''' Thrown when a licence is refused: not signed, not valid, or broken by a compliance rule.
    ''' </summary>
    <Serializable>
    Public Class LicenseException
        Inherits CoreException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(format As String, ParamArray args() As Object)
            MyBase.New(format, args)
        End Sub

        Public Sub New(innerEx As Exception, format As String, ParamArray args() As Object)
            MyBase.New(innerEx, format, args)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

End Namespace
