' A plain form that adds nothing to Form beyond reporting the constant class name "BasicForm" and
' passing its form type to the base constructor.
#Region " Imports "

Imports System.Web
Imports Sydatra.Core.Internals

#End Region

Namespace Explorer

    <Auditable("AuditForm")>
    Public Class BasicForm
        Inherits Form

#Region " Properties "

        <Auditable>
        Public Overrides ReadOnly Property FormClass As String
            Get
                Return "BasicForm"
            End Get
        End Property

#End Region

#Region " Constructors "

        Protected Sub New()
            MyBase.New()
        End Sub

        Friend Sub New(formType As FormType)
            MyBase.New(formType)
        End Sub

#End Region

    End Class

End Namespace
