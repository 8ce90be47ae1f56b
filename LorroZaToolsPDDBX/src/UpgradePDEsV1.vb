' Reports entities that have more than one row in a property data extension table, without
' changing any data. Execute walks every extension returned by Extension.List and asks
' GetEntityInfo for each EntityID that has more than one row in that extension's table. It then
' looks up each entity's name with GetEntityName and logs the row count. All of this runs inside
' one CoreTransaction.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Xml.Linq
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Extensions

''' <summary>
''' Identifies the property data extensions that have been impacted by a bug in 6.2 that could cause duplicate property data.
''' </summary>

Friend NotInheritable Class UpgradePDEsV1
    Implements IDbxAction

#Region " Constructor "

#End Region

#Region " Public methods "

    ''' <summary>
    ''' Executes the action.
    ''' </summary>
    ''' <param name="dal">The data access layer for the source database.</param>
    ''' <param name="objName">The action name.</param>

    Public Sub Execute(dal As DAL, objName As String) Implements IDbxAction.Execute

        Main.Log.Info("Upgrading property data extensions ...")

        Using session = New CoreTransaction()

            For Each ext In Extension.List(False)

                For Each item In GetEntityInfo(dal, ext.GetTableName(False))

                    Dim name = GetEntityName(dal, item.EntityID)
                    Main.Log.InfoFormat("Found {0} rows in {1} for {2} (ID={3})", item.RowCount, ext.Name, name, item.EntityID)

                Next

            Next

        End Using

    End Sub

#End Region

#Region " Private methods "

    ''' <summary>
    ''' Only groups with COUNT(*) &gt; 1 are returned, so an entity with a single row is never
    ''' listed. An entity with 3 rows yields an item with its EntityID and a RowCount of 3. The
    ''' table name is appended to the SQL text as given.
    ''' </summary>
    Private Function GetEntityInfo(dal As DAL, tableName As String) As List(Of EntityInfo)

        Dim items = New List(Of EntityInfo)()

        Dim sql = New StringBuilder()
        sql.AppendLine("SELECT [EntityID], COUNT(*)")
        sql.Append("FROM ").AppendLine(tableName)
        sql.AppendLine("GROUP BY [EntityID]")
        sql.AppendLine("HAVING COUNT(*) > 1")

        Using connection = dal.CreateConnection()
            connection.Open()

            Using command = dal.CreateCommand(connection, sql.ToString())
                Using reader = command.ExecuteReader()
                    While reader.Read()

                        Dim item = New EntityInfo()
                        item.EntityID = reader.GetInt32(0)
                        item.RowCount = reader.GetInt32(1)

                        items.Add(item)

                    End While
                End Using
            End Using

            connection.Close()
        End Using

        Return items

    End Function

    Private Function GetEntityName(dal As DAL, entID As Integer) As String
        Dim sql = <![CDATA[
SELECT [Name] FROM [dbo].[Entity] WHERE [EntityID] = @entID
]]>.Value
        ' The entity ID is passed as a SQL parameter rather than being built into the query text,
        ' and the scalar result is converted with CStr.
        Return CStr(dal.ExecuteScalar("SELECT [Name] FROM [dbo].[Entity] WHERE [EntityID] = @entID", New SqlParameter("@entID", entID)))
    End Function

#End Region

#Region " Inner Classes "

    ''' <summary>
    ''' Holds one result row of GetEntityInfo: the entity's ID and how many rows it has in the
    ''' scanned table.
    ''' </summary>
    Private NotInheritable Class EntityInfo

        Friend EntityID As Integer
        Friend RowCount As Integer

    End Class

#End Region

End Class
