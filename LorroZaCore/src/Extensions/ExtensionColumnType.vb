' Describes a kind of extension column, read from the database, and builds columns of that kind by
' reflection. ClassName holds the ExtensionColumn subclass. CreateColumn resolves it with
' Type.GetType and invokes its (ExtensionColumnType, String, String) constructor, public or not,
' passing this type, the name and the description. List returns all types through a named query,
' and Load finds one by custom ID.
#Region " Imports "

Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Reflection
Imports Sydatra.Data.Entities

#End Region

Namespace Extensions
Public Class ExtensionColumnType
    Inherits PersistableBase(Of ExtensionColumnType, Integer)

#Region " Static & Constants "
    ''' <summary>
    ''' This is the constructor signature that every class named by ClassName must declare, as
    ''' BooleanColumn's Friend constructor does.
    ''' </summary>
    Private Shared ReadOnly ArgTypes() As System.Type = {GetType(ExtensionColumnType), GetType(String), GetType(String)}
#End Region

#Region " Properties "

    Private _customId As String
    Public Overridable Property CustomId() As String
        Get
            Return _customId
        End Get
        Protected Set(ByVal value As String)
            _customId = value
        End Set
    End Property

    Private _name As String
    Public Overridable Property Name() As String
        Get
            Return _name
        End Get
        Protected Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Private _desc As String
    Public Overridable Property Description() As String
        Get
            Return _desc
        End Get
        Protected Set(ByVal value As String)
            _desc = value
        End Set
    End Property

    Private _icon As String
    Public Overridable Property Icon() As String
        Get
            Return _icon
        End Get
        Protected Set(ByVal value As String)
            _icon = value
        End Set
    End Property

    ''' <summary>
    ''' The custom ID is prefixed with "sys$column.", so CustomId "Bool" gives "sys$column.Bool".
    ''' </summary>
    Public Overridable ReadOnly Property ViewCustomID() As String
        Get
            Return String.Format("sys$column.{0}", CustomId)
        End Get
    End Property

    Private _className As String
    Protected Overridable Property ClassName() As String
        Get
            Return _className
        End Get
        Set(ByVal value As String)
            _className = value
        End Set
    End Property

    Private _sequence As Integer
    Protected Overridable Property Sequence() As Integer
        Get
            Return _sequence
        End Get
        Set(ByVal value As Integer)
            _sequence = value
        End Set
    End Property
#End Region

#Region " Constructor "

    Protected Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' ClassName must be a name that Type.GetType can resolve, and that type must declare the
    ''' ArgTypes constructor. desc defaults to Nothing.
    ''' </summary>
    Public Overridable Function CreateColumn(ByVal name As String, ByVal Optional desc As String = Nothing) As ExtensionColumn
        Return CType(System.Type.GetType(ClassName).GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, ArgTypes, Nothing).Invoke(New Object() {Me, name, desc}), ExtensionColumn)
    End Function

    Public Shared Function List() As IList(Of ExtensionColumnType)
        Return GetQuery("ExtensionColumnType.List").List(Of ExtensionColumnType)()
    End Function

    Public Shared Shadows Function Load(ByVal customID As String) As ExtensionColumnType
        Return CustomX.Load(Of ExtensionColumnType)(customID)
    End Function

#End Region

End Class
End Namespace
