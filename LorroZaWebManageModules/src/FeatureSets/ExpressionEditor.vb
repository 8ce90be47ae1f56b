' Configures the client-side expression editor with the names of the id and name properties it
' should use. Both properties start as Nothing unless the two-argument constructor fills them.
Imports System.ComponentModel.DataAnnotations

Namespace FeatureSets
	Public Class ExpressionEditor
		Inherits UI.FeatureSets.MicroEditor

        Private _IdProperty As String
        Private _NameProperty As String

		Public Sub New()
			Script = "PDJS.Shared.Features.Editors.ExpressionEditor"
		End Sub

        ''' <summary>
        ''' Chains to the parameterless constructor first, so Script is set before the property
        ''' names are stored.
        ''' </summary>
        Public Sub New(ByVal idProperty As String, ByVal nameProperty As String)
            Me.New()
            Me.IdProperty = idProperty
            Me.NameProperty = nameProperty
		End Sub

        Public Property IdProperty() As String
            Get
                Return _IdProperty
            End Get
            Set(value As String)
                _IdProperty = value
            End Set
        End Property

        Public Property NameProperty() As String
            Get
                Return _NameProperty
            End Get
            Set(value As String)
                _NameProperty = value
            End Set
        End Property
	End Class
End Namespace
