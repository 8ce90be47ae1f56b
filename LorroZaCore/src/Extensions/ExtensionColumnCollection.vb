' Holds an extension's columns and is the way to attach a new one. Add checks the column limit and
' the uniqueness rule, links the column to the parent Extension and persists it, which also
' creates its table column. Lookups by Id or by custom ID search only the items already in the
' list.
#Region " Imports "

Option Strict On
Option Explicit On

Imports Sydatra.Data
Imports Sydatra.Data.Collections

#End Region

Namespace Extensions
Public NotInheritable Class ExtensionColumnCollection
    Inherits ListCollection(Of Extension, ExtensionColumn)

#Region " Constants & Shared "

    ''' <summary>
    ''' Add refuses a column once the list holds this many, so the 251st column throws.
    ''' </summary>
    Public Const MAX_COLUMNS As Integer = 250

#End Region

#Region " Properties & Methods "

    Default Public ReadOnly Property Column(ByVal id As Integer) As ExtensionColumn
        Get
            Return Me.Items.SingleOrDefault(Function(x) x.Id = id)
        End Get
    End Property

    ''' <summary>
    ''' Matching ignores case. A missing ID gives Nothing, and SingleOrDefault throws if two columns
    ''' share the custom ID.
    ''' </summary>
    Default Public ReadOnly Property Column(ByVal customID As String) As ExtensionColumn
        Get
            Return Me.Items.SingleOrDefault(Function(x) String.Equals(x.CustomId, customID, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
#End Region

#Region " Constructor "
    Protected Sub New()
        MyBase.New()
    End Sub

    Friend Sub New(ByVal parent As Extension)
        MyBase.New(parent)
    End Sub
#End Region

#Region " Public Methods "

    ''' <summary>
    ''' The column must not already belong to an extension. Extension is set before Persist because
    ''' Persist throws when Extension is Nothing.
    ''' </summary>
    Public Sub Add(ByVal col As ExtensionColumn)
        If Me.Items.Count >= MAX_COLUMNS Then Throw New InvalidOperationException("The Extension already has the maximum number of columns allowed!")
        If (col.Extension IsNot Nothing) Then Throw New InvalidOperationException("The Column was already added to an Extension!")
        If (col.IsUnique) AndAlso (Not Me.Parent.IsList) Then Throw New NotSupportedException("Unique columns may only be added to Extensions where IsList is true!")
        Me.Items.Add(col)
        col.Extension = Me.Parent
        col.Persist()
    End Sub

    Public Function ColumnNameExists(ByVal name As String) As Boolean
        Return Me.Items.Any(Function(x) String.Equals(x.ColumnName, name, StringComparison.OrdinalIgnoreCase))
    End Function
    
#End Region

End Class
End Namespace
