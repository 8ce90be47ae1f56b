' Feeds typed values into a wrapped hash algorithm block by block and returns the digest as
' Base64. Each Apply overload turns its value into bytes and passes them to the byte-range
' overload, and Nothing nullables or blank strings add nothing. After GetHash, the next Apply
' restarts the hash, and Dispose disposes the wrapped algorithm.
Imports System.Security.Cryptography
Imports System.Text

Namespace Security

	Public NotInheritable Class IncrementalHash
		Implements IDisposable

		Public Sub New(hash As HashAlgorithm)
			Me.Hash = hash
		End Sub

		Private Hash As HashAlgorithm

		Private IsDisposed As Boolean = False
		Private IsFinished As Boolean = False

		Sub Apply(val As Boolean?)
			If Not val.HasValue Then Exit Sub

			Apply(BitConverter.GetBytes(val.Value))
		End Sub

		Sub Apply(val As Decimal?)
			If Not val.HasValue Then Exit Sub

			' Decimal.GetBits returns four integers, each hashed as four bytes, so a decimal adds
			' 16 bytes.
			For Each i In Decimal.GetBits(val.Value)
				Apply(i)
			Next
		End Sub

		Sub Apply(val As Integer?)
			If Not val.HasValue Then Exit Sub

			Apply(BitConverter.GetBytes(val.Value))
		End Sub

		Sub Apply(val As Long?)
			If Not val.HasValue Then Exit Sub

			Apply(BitConverter.GetBytes(val.Value))
		End Sub

		Sub Apply(val As Guid?)
			If Not val.HasValue Then Exit Sub

			Apply(val.Value.ToByteArray)
		End Sub

		Sub Apply(val As String)
			If String.IsNullOrWhiteSpace(val) Then Exit Sub

			Apply(Encoding.UTF8.GetBytes(val))
		End Sub

		Sub Apply(data() As Byte)
			Apply(data, 0, data.Length)
		End Sub

		Sub Apply(data() As Byte, offset As Integer, length As Integer)
			If IsDisposed Then Throw New ObjectDisposedException(NameOf(IncrementalHash))

			If data Is Nothing OrElse data.Length = 0 Then Exit Sub

			' A previous GetHash finalized the algorithm, so it is reset and these bytes start a
			' new hash instead of extending the old one.
			If IsFinished Then
				Hash.Initialize()

				IsFinished = False
			End If

			Hash.TransformBlock(data, offset, length, Nothing, 0)
		End Sub

		Public Function GetHash() As String
			If IsDisposed Then Throw New ObjectDisposedException(NameOf(IncrementalHash))

			' A second GetHash with no Apply in between resets first, so it returns the hash of
			' empty input.
			If IsFinished Then
				Hash.Initialize()
			Else
				IsFinished = True
			End If

			Hash.TransformFinalBlock(Array.Empty(Of Byte), 0, 0)

			Return Convert.ToBase64String(Hash.Hash)
		End Function

		Public Sub Dispose() Implements IDisposable.Dispose
			IsDisposed = True

			If Hash IsNot Nothing Then
				Hash.Dispose()
				Hash = Nothing
			End If
		End Sub

	End Class

End Namespace
