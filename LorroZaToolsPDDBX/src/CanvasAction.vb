' Base class for upgrade actions that work on canvas documents in the Canvas_Document table.
' Subclasses implement Execute and use the shared helpers to read all document IDs, read ID and
' content pairs, or write one document's content back. Each helper opens its own connection from
' the DAL and closes it before returning, so no connection or transaction is shared between calls.
Imports System.Data.SqlClient
Imports System.Collections.Generic

Friend MustInherit Class CanvasAction
  Implements IDbxAction

  ''' <summary>
  ''' Protected, but callers still reach it through IDbxAction.Execute, which it implements.
  ''' </summary>
  Protected MustOverride Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute

#Region " Document IDs "

  ''' <summary>
  ''' Returns the ID of every row in the order the server yields them, since there is no ORDER BY;
  ''' an empty table gives an empty list.
  ''' </summary>
  Protected Function GetDocumentIDs(dal As DAL) As List(Of Guid)
    Dim sql As String = <![CDATA[
SELECT [DocumentID]
FROM [dbo].[Canvas_Document];
]]>.Value.Trim()

    Dim ids As New List(Of Guid)

    Using cn As SqlConnection = dal.CreateConnection()
      cn.Open()

      Using cmd As SqlCommand = dal.CreateCommand(cn, sql)
        Using rd As SqlDataReader = cmd.ExecuteReader()
          While rd.Read()
            ids.Add(rd.GetGuid(0))
          End While
        End Using
      End Using

      cn.Close()
    End Using

    Return ids
  End Function

#End Region

#Region " Load Document "

  ''' <summary>
  ''' A caller-supplied query must return a Guid in column 0 and a string in column 1, and must
  ''' return each ID once, because Dictionary.Add throws on a duplicate key.
  ''' </summary>
  Protected Overridable Function LoadDocuments(dal As DAL, Optional sql As String = Nothing) As Dictionary(Of Guid, String)
    If String.IsNullOrWhiteSpace(sql) Then
      sql = <![CDATA[
SELECT [DocumentID], [Content]
FROM [dbo].[Canvas_Document];
]]>.Value.Trim()
    End If

    Dim xmls As New Dictionary(Of Guid, String)

    Using cn As SqlConnection = dal.CreateConnection()
      cn.Open()

      Using cmd As SqlCommand = dal.CreateCommand(cn, sql)
        Using rd As SqlDataReader = cmd.ExecuteReader()
          While rd.Read()
            Dim id = rd.GetGuid(0)
            Dim xml = rd.GetString(1)

            ' Documents with blank content are left out of the result, so callers never see them.
            If Not String.IsNullOrWhiteSpace(xml) Then
              xmls.Add(id, xml)
            End If
          End While
        End Using
      End Using

      cn.Close()
    End Using

    Return xmls
  End Function

#End Region

#Region " Save "

  ''' <summary>
  ''' The parameters are matched by name, so their order does not matter; if no row has the ID,
  ''' nothing is changed.
  ''' </summary>
  Protected Sub SaveDocument(dal As DAL, id As Guid, content As String)
    Dim sql As String = <![CDATA[
UPDATE [dbo].[Canvas_Document]
SET [Content] = @content
WHERE [DocumentID] = @id;
]]>.Value.Trim()

    Using cn As SqlConnection = dal.CreateConnection()
      cn.Open()

      dal.ExecuteNonQuery(cn, sql,
                          New SqlParameter("@id", id),
                          New SqlParameter("@content", content)
                          )

      cn.Close()
    End Using
  End Sub

#End Region

End Class
