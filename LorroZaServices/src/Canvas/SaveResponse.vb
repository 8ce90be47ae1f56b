' Result of a save, holding the document, a changed flag and a list of error messages. Callers
' build the list through AddError and test it through HasSaveErrors.
Imports System.Runtime.Serialization
Imports Sydatra.Services.Canvas

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class SaveResponse

#Region " Public Properties "

        <DataMember()>
        Public Property Document() As DocumentDTO

        <DataMember()>
        Public Property HasChanged() As Boolean

        <DataMember()>
        Public Property SaveErrors() As SaveErrors

        ''' <summary>
        ''' Not a DataMember, so it is never serialized. It is false both when SaveErrors is Nothing
        ''' and when the list is empty.
        ''' </summary>
        Public ReadOnly Property HasSaveErrors() As Boolean
            Get
                Return (Me.SaveErrors IsNot Nothing AndAlso Me.SaveErrors.Count > 0)
            End Get
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Creates the list on first use, then formats msg with args. For example, AddError("Row
        ''' {0}: {1}", 4, "bad") adds "Row 4: bad".
        ''' </summary>
        Public Sub AddError(msg As String, ParamArray args As Object())
            If (Me.SaveErrors Is Nothing) Then
                Me.SaveErrors = New SaveErrors()
            End If
            Me.SaveErrors.Add(String.Format(msg, args))
        End Sub

#End Region

    End Class

    <CollectionDataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class SaveErrors
        Inherits List(Of String)

#Region " Public Constructor "

        Public Sub New()
        End Sub

#End Region

    End Class

End Namespace
