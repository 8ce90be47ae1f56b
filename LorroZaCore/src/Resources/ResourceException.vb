Imports System.Runtime.Serialization
Imports Sydatra.Core

Namespace Resources

    ''' <summary>
    ''' A resource operation that its kind does not allow (content on a folder, a name without extension...).
    ''' </summary>
    <Serializable>
    Public Class ResourceException
        Inherits CoreException

        Public Sub New(msg As String, ParamArray args As Object())
            MyBase.New(msg, args)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

End Namespace
