' Resolves data-tag segments about a file entity. With no further segment it yields the file name;
' otherwise the next key picks a file property, and any other key goes to the base GetData with
' the advanced path. The document-type and folder handlers are registered in the constructor.
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports Sydatra.Core.Extensions
Imports Sydatra.Data.Entities

Namespace Handlers

	Friend NotInheritable Class FileHandler
		Inherits DataTagHandler(Of FileHandler)

		Protected Overrides ReadOnly Property Keys() As IEnumerable(Of String)
			Get
				Return {"file"}
			End Get
		End Property

		Public Sub New()
			Register(DataTagHandler(Of DocumentTypeHandler).Instance)
			Register(DataTagHandler(Of FileFolderHandler).Instance)
		End Sub

		Public Overrides Function GetData(ByVal path As DataTagPath) As Object
            Dim file As Files.File = TryCast(path.Entity, Files.File)
            If file Is Nothing Then Return Nothing

            If Not path.HasNext() Then
                Return file.FileName
            End If

            path = path.GetNext()

            Select Case path.Key
                Case "id"
                    Return file.Id
                Case "name"
                    Return file.FileName
                Case "ext"
                    Return file.Extension
                Case "size"
                    ' Size is returned as text produced by FormatBytes, not as the raw byte count.
                    Return file.FileSize.FormatBytes()
                Case "icon"
                    Return file.FileType.Icon
                Case "mime"
                    Return file.FileType.MimeType
                Case "type"
                    Return file.FileType.Name
                Case Else
                    ' Unmatched keys are not rejected here, so handlers registered in the
                    ' constructor get a chance to answer them.
                    Return MyBase.GetData(path)
            End Select
        End Function

	End Class

End Namespace
