' Stores binary content in database rows keyed by a Guid, reachable either as a mapped entity
' through Content or as a stream through raw SQL commands on the current session. Insert streams a
' new row under a fresh Guid and reloads it as an entity. Update overwrites an existing row by ID,
' and WriteTo copies stored bytes into a caller's stream.
Imports System.Data
Imports System.IO
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports System.Data.SqlClient

Namespace Resources
'Read/Write Blobs
Public Class Blob
	Inherits AuditInfoBase(Of Blob, Guid)
	
	Public Overridable Property Content As Byte()
	
	Public Sub New()
		MyBase.New
	End Sub
	Public Sub New(ByVal content As Byte())
		MyBase.New
		Me.Content = content
	End Sub
	
	Public Shared Function Insert(ByVal src As Stream) As Blob
		Dim id As Guid = Guid.NewGuid()
		Using cmd As SqlCommand = Sydatra.Data.CurrentSession.CreateCommand(SessionManager.GetQuerySQL("Blob.Insert"), _
			New SqlParameter("@blobID", id), _
			New SqlParameter("@blob", SqlDbType.Binary, -1) With {.Value = src}, _
			New SqlParameter("@createdBy", Sydatra.Core.Security.CurrentUser.GetName()), _
			New SqlParameter("@createdDate", DateTime.Now)
		)
			cmd.ExecuteNonQuery()
		End Using
		' Reloads by the new ID so the caller gets an entity for the row just written.
		Return Blob.Load(id)
	End Function
	Public Shared Sub Update(ByVal src As Stream, ByVal blobID As Guid)
		Using cmd As SqlCommand = Sydatra.Data.CurrentSession.CreateCommand(SessionManager.GetQuerySQL("Blob.Update"), _
			New SqlParameter("@blobID", blobID), _
			New SqlParameter("@blob", SqlDbType.Binary, -1) With {.Value = src}
		)
			cmd.ExecuteNonQuery()
		End Using
	End Sub
	Public Shared Sub WriteTo(ByVal dst As Stream, ByVal blobID As Guid)
		Using cmd As SqlCommand = Sydatra.Data.CurrentSession.CreateCommand(SessionManager.GetQuerySQL("Blob.WriteTo"), _
			New SqlParameter("@blobID", blobID)
		)
			' SequentialAccess lets GetStream read the column as a stream. A missing row or a NULL
			' column writes nothing to dst.
			Using reader As Common.DbDataReader = cmd.ExecuteReader(System.Data.CommandBehavior.SequentialAccess)
				If reader.Read() AndAlso (Not reader.IsDBNull(0)) Then
					Using src As Stream = reader.GetStream(0)
						src.CopyTo(dst)
					End Using
				End If
			End Using
		End Using
	End Sub
End Class
End Namespace
