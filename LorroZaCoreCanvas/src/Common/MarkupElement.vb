' Holds a raw markup string as a serializable element that reports IsCreatable as False. When
' loaded at runtime, it replaces the tags inside the markup after the base load.
Imports System.Runtime.Serialization
Imports Sydatra.Data.Entities
Imports Sydatra.Core.Extensions

Namespace Common

    ''' <summary>
    ''' Raw markup
    ''' </summary>
    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:=CanvasElement.CanvasNS)>
    Public NotInheritable Class MarkupElement : Inherits Element

#Region " PROPERTIES "

        Public Overrides ReadOnly Property IsCreatable As Boolean
            Get
                Return False
            End Get
        End Property

#End Region

#Region " MEMBERS "

        Private _Markup As String

        <DataMember(Order:=1)>
        Public Property Markup As String
            Get
                Return _Markup
            End Get
            Set(ByVal value As String)
                _Markup = value
            End Set
        End Property

#End Region

#Region " METHODS "

        ''' <summary>
        ''' The tag-replaced result overwrites the stored markup, so after loading the element keeps
        ''' only the replaced text.
        ''' </summary>
        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            MyBase.LoadActual(ctx)
            Markup = ctx.ReplaceTags(Markup, Me, NameOf(Markup))
        End Sub

#End Region

    End Class


End Namespace
