Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Jobs
	''' <summary>
	'''   Renders a Feature Set that enables template editing.
	''' </summary>
	''' <remarks>
	'''   The template is an HTML xml string that must be parsed upon saving.
	''' </remarks>
	<RichTextEditor("Text")>
	Public Class JobNotificationFeature
		Inherits Feature(Of JobNotificationUIO)

#Region " Constructors "

		''' <summary>
		'''   Creates a new instance of the class.
		''' </summary>
		''' <param name="target">The Feature Set context object.</param>
		Public Sub New(ByVal target As TargetContext)
			MyBase.New(target)
		End Sub

#End Region

#Region " Properties "

		''' <summary>
		'''   The string content of the dialog. The dialog must be parsed upon saving.
		''' </summary>
		<AllowHtml()>
		Public Property Text As String

#End Region

#Region " Methods "

		''' <summary>
		'''   Initializes the feature set.
		''' </summary>
		Public Overrides Sub Load()
			' The class-level RichTextEditor attribute refers to this property by the string
			' "Text", so a rename must update both. AllowHtml lets MVC model binding accept the
			' markup.
			Text = Target.Text
		End Sub

        ''' <summary>
        '''   Saves feature set information back to the target.
        ''' </summary>
        Public Overrides Sub Save()
            ' Writes the edited markup back unchanged. JobNotificationArbiter.OnCommit then stores
            ' dto.Text under the chosen setting key.
            Target.Text = Text
        End Sub

#End Region

	End Class
End Namespace
