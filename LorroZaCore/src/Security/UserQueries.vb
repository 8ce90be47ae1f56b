Imports Sydatra.Data
Imports LorroZa.Services.Security

Namespace Security

    ''' <summary>
    ''' Represents the user queries.
    ''' </summary>
    Public NotInheritable Class UserQueries

        ''' <summary>
        ''' Only shared members; no instances are created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Gets the user logins for the specified period.
        ''' </summary>
        Public Shared Function GetLogins(ByVal start As DateTime, ByVal cutoff As DateTime, ByVal months As Integer) As UserLoginsCollection
            ' Rows from the named query are mapped to UserLoginsDTO and wrapped in the collection.
            Return New UserLoginsCollection(CurrentSession _
                .GetQuery("UserQueries.GetLogins") _
                .SetDateTime("start", start) _
                .SetDateTime("cutoff", cutoff) _
                .SetInt32("months", months) _
                .TransList(Of UserLoginsDTO)())
        End Function

        ''' <summary>
        ''' Gets the user logins for the specified users and period.
        ''' </summary>
        Public Shared Function GetLogins(ByVal start As DateTime, ByVal cutoff As DateTime, ByVal months As Integer, ByVal userIDs As List(Of Integer)) As UserLoginsCollection
            Return New UserLoginsCollection(CurrentSession _
                .GetQuery("UserQueries.GetLogins.ForUsers") _
                .SetDateTime("start", start) _
                .SetDateTime("cutoff", cutoff) _
                .SetInt32("months", months) _
                .SetParameterList("userIDs", CType(userIDs, IEnumerable)) _
                .TransList(Of UserLoginsDTO)())
        End Function

        ''' <summary>
        ''' Gets the user logins by department for the specified period.
        ''' </summary>
        Public Shared Function GetLoginsByDepartment(ByVal start As DateTime, ByVal cutoff As DateTime) As UserLoginsCollection
            ' Unlike GetLogins, this query takes no months parameter.
            Return New UserLoginsCollection(CurrentSession _
                .GetQuery("UserQueries.GetLoginsByDepartment") _
                .SetDateTime("start", start) _
                .SetDateTime("cutoff", cutoff) _
                .TransList(Of UserLoginsDTO)())
        End Function
    End Class
End Namespace
