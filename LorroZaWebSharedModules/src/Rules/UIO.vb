' Plain data shapes for what rule and script handling sends back to the UI. ScriptResponseUIO
' holds alerts, errors, entity changes, an optional prompt and an optional redirect.
' SubmitResponseUIO and its subclasses add validation errors, and the entity and list-row
' responses also carry a Document. The types hold no logic, so each Has flag must be set by
' whoever fills the matching data.
Imports LorroZa.Web.UI.Canvas

Namespace Rules

	Public Class PromptUIO

		Public Property AllowCancel As Boolean
		Public Property AllowOnAlert As Boolean
		Public Property AllowOnError As Boolean
		Public Property Context As PromptContextUIO
		Public Property Mode As String
		Public Property Type As String
		Public Property Title As String
		Public Property Message As String
		''' <summary>
		''' Created empty so options can be added without a null check, unlike Context, which stays
		''' Nothing until assigned.
		''' </summary>
		Public Property Options As PromptOptionCollectionUIO = New PromptOptionCollectionUIO
		Public Property Rollback As Boolean

	End Class

	''' <summary>
	''' The ids are nullable so an id that is not supplied stays Nothing rather than looking like a
	''' real id of 0.
	''' </summary>
	Public NotInheritable Class PromptContextUIO

		Public Property ExtensionId As Integer?
		Public Property EntityId As Integer?
		Public Property RowId As Integer?

	End Class

	Public NotInheritable Class PromptOptionUIO

		Public Property Label As String
		Public Property Detail As String
		Public Property EntityId As Integer?
		Public Property FolderId As Integer?
		Public Property Script As PromptScriptUIO
		Public Property Url As String

	End Class

	Public NotInheritable Class PromptScriptUIO

		Public Property Name As String
		Public Property ContextId As String
		Public Property ContextValue As String

	End Class

	Public NotInheritable Class PromptOptionCollectionUIO : Inherits List(Of PromptOptionUIO)
	End Class

	Public Class RedirectUIO

		Public Property AllowOnAlert As Boolean
		Public Property AllowOnError As Boolean
		Public Property EntityId As Integer?
		Public Property FolderId As Integer?
		Public Property Url As String

	End Class

	''' <summary>
	''' Document comes from the imported LorroZa.Web.UI.Canvas namespace.
	''' </summary>
	Public NotInheritable Class EntityResponseUIO : Inherits SubmitResponseUIO

		Public Property Document As Document
		Public Property EntityId As Integer
		Public Property EntityName As String
		Public Property EntityTypeName As String

	End Class

	Public NotInheritable Class ListDataResponseUIO : Inherits SubmitResponseUIO

		Public Property Document As Document
		Public Property EntityId As Integer
		Public Property RowID As Integer

	End Class

	Public MustInherit Class SubmitResponseUIO : Inherits ScriptResponseUIO

		''' <summary>
		''' Created empty, with one message per Guid key. Calling Add twice with the same Guid
		''' throws ArgumentException, while the indexer replaces the message. HasValidationErrors is
		''' not computed from this dictionary.
		''' </summary>
		Public Property ValidationErrors As ValidationErrorsUIO = New ValidationErrorsUIO
		Public Property HasValidationErrors As Boolean

	End Class

	Public NotInheritable Class ValidationErrorsUIO : Inherits Dictionary(Of Guid, String)
	End Class

	Public NotInheritable Class ValidateResponseUIO : Inherits SubmitResponseUIO
	End Class

	Public Class ScriptResponseUIO

		''' <summary>
		''' Context and the properties below start as Nothing, so readers must check for null before
		''' use.
		''' </summary>
		Public Property Context As Dictionary(Of String, Object)
		Public Property EntityChanges As EntityChangesUIO
		Public Property Prompt As PromptUIO
		Public Property Redirect As RedirectUIO
		Public Property ScriptAlerts As ScriptAlertsUIO
		Public Property ScriptErrors As ScriptErrorsUIO
		''' <summary>
		''' These flags are plain properties, not derived from EntityChanges, ScriptAlerts or
		''' ScriptErrors, so a list can hold entries while its flag is still False.
		''' </summary>
		Public Property HasEntityChanges As Boolean
		Public Property HasScriptAlerts As Boolean
		Public Property HasScriptErrors As Boolean

	End Class

	Public NotInheritable Class ScriptAlertsUIO : Inherits List(Of String)
	End Class

	Public NotInheritable Class ScriptErrorsUIO : Inherits List(Of String)
	End Class

End Namespace
