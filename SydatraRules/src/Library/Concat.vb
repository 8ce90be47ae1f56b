' Builds one string from the string values of the sub-terms, in order. It can put a separator
' between the pieces and can apply a composite format to each piece. The format, linefeed and
' separator settings are read once from the tree node and reused on every evaluation.
Imports System.Text
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Concatenates the strings together.
	''' </summary>
	Friend NotInheritable Class Concat

		Inherits StringTerm

		Private ReadOnly Format As String
		Private ReadOnly Linefeeds As Boolean
		Private ReadOnly Separator As String

		Friend Sub New(node as TreeNode)
			MyBase.New(node)
			Format = node.GetString("fmt", Nothing)
			Linefeeds = node.GetBoolean("lf", False)
			Separator = node.GetJoinSeparator(Nothing)
		End Sub

		Protected Overrides Function GetStringValue(ctx As Context) As String

			Dim sb As New StringBuilder 'Assume the StringBuilder doesn't need to be capacitated.
			For Each term As Term In Node.SubTerms

				Dim value As String = term.GetString(ctx)
				If value IsNot Nothing Then

					' The separator is written only after something has been appended. A null
					' value therefore adds nothing, and an empty first value adds no separator:
					' the values "" and "a" with separator "," give "a".
					If sb.Length > 0 Then
						If Linefeeds
							' AppendLine writes the separator followed by a newline, so a missing
							' separator still leaves one newline between the pieces.
							sb.AppendLine(Separator)
						Else
							sb.Append(Separator)
						End If
					End If

					If Format IsNot Nothing Then
						' The value fills placeholder {0}. With format "[{0}]", separator "," and
						' the values "a" and "b", the result is "[a],[b]".
						sb.AppendFormat(Format, value)
					Else
						sb.Append(value)
					End If

				End If

			Next

			' With no sub-terms, or only null values, the result is an empty string rather than
			' Nothing.
			Return sb.ToString

		End Function

		Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("concat", {"join"}, 0, Integer.MaxValue)
			End Sub

			Public Overrides Function Create(ByVal node as TreeNode) As Term

				Return New Concat(node)

			End Function

		End Class

	End Class

End Namespace
