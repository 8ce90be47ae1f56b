' Holds the group state that the group features read in Load and write in Save. This includes the
' name and description, flags such as IsBuiltIn and IsEveryone, nullable audit dates, and the
' lists of user IDs to add and remove.
Imports LorroZa.Services.Security
Namespace Security
Public Class GroupUIO
    Public Property Description As String
    Public Property ID As Integer?
    Public Property IsAdministrators As Boolean
    Public Property IsBuiltIn As Boolean
    Public Property IsEveryone As Boolean
    Public Property IsSystemAdministrators As Boolean
    Public Property LastSync As Date?
    Public Property Name As String
    Public Property UsersAdded As List(Of Integer)
    Public Property UsersRemoved As List(Of Integer)
    Public Property CreatedBy As String
    Public Property CreatedDate As Date?
    Public Property ChangedBy As String
    Public Property ChangedDate As Date?
End Class
End Namespace
