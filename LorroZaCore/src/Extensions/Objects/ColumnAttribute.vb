' Marks a property as mapped to an extension column, named by extension and column custom IDs.
' Both are required: blank ones throw ArgumentNullException, and both are stored trimmed, so "
' Orders " becomes "Orders".
Imports System

Namespace Extensions.Objects
<AttributeUsage(AttributeTargets.Property)> _
Public NotInheritable Class ColumnAttribute
    Inherits Attribute

    Private _ExtID As String
    Public ReadOnly Property ExtID() As String
        Get
            Return _ExtID
        End Get
    End Property

    Private _ColID As String
    Public ReadOnly Property ColID() As String
        Get
            Return _ColID
        End Get
    End Property

    Public Sub New(ByVal extID As String, ByVal colID As String)
        If String.IsNullOrWhiteSpace(extID) Then Throw New System.ArgumentNullException("extID")
        If String.IsNullOrWhiteSpace(colID) Then Throw New System.ArgumentNullException("colID")
        Me._ExtID = extID.Trim()
        Me._ColID = colID.Trim()
    End Sub

End Class
End Namespace
