Imports System.Text.RegularExpressions
Imports Sydatra.Validation

Namespace Validation

	Public Module ValidationConstants

		'''
		''' Provides a regex pattern for selecting all
		''' text containing markup (images, tags, etc.).
		'''
		Public ReadOnly CONTAINS_MARKUP_PATTERN As String = <![CDATA[
</?(\w|-)+((\s+(\w|-)+(\s*=\s*(?:"(.|\n)*?"|'(.|\n)*?'|[^'">\s]+))?)+\s*|\s*)/?>
]]>.Value.Trim()

		''' <summary>
		''' Built from the pattern after Trim removed the literal's line breaks; the pattern field
		''' must stay declared above this one.
		''' </summary>
		Public ReadOnly CONTAINS_MARKUP_REGEX As New Regex(CONTAINS_MARKUP_PATTERN)

	End Module

End Namespace
