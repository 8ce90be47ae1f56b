' Holds a named piece of rule text. The text is either given directly or read from a file, and
' both values are fixed once a constructor finishes.
Imports System.IO

Namespace Internals
	Public NotInheritable Class RuleSource
		Private _Name As String
		Private _Content As String
		Public ReadOnly Property Name As String
			Get
				Return _Name
			End Get
		End Property
		Public ReadOnly Property Content As String
			Get
				Return _Content
			End Get
		End Property
		Public Sub New(ByVal name As String, ByVal content As String)
			_Name = name
			_Content = content
		End Sub
		Public Sub New(ByVal filePath As String)
			' The file name without its extension becomes the name, so "rules/orders.txt" gives
			' "orders".
			_Name = Path.GetFileNameWithoutExtension(filePath)
			' The whole file is read when the object is built.
			_Content = File.ReadAllText(filePath)
		End Sub
	End Class
End Namespace
