Imports System.Runtime.Serialization
Imports Sydatra.Core

Namespace Extensions.Objects

    ''' <summary>
    ''' A property of an object class can't be mapped to an extension column.
    ''' </summary>
    <Serializable>
    Public Class ObjectException
        Inherits CoreException

        Public Sub New(msg As String, ParamArray args As Object())
            MyBase.New(msg, args)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

End Namespace
