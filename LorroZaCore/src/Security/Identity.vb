Imports System.Collections.Generic

Imports Sydatra.Data
Imports Sydatra.Data.Audit

Namespace Security

  ''' <summary>
  ''' Shared base for users and groups. IdentityType decides which kind a row is and whether a group
  ''' is built in.
  ''' </summary>
  <HasIgnoreUpdates()>
  Public MustInherit Class Identity
    Inherits Entities.ElementBase(Of Identity, Integer)

#Region " Public Properties "

    Public MustOverride ReadOnly Property IdentityClass() As String

    ''' <summary>
    ''' Set only by the typed constructor. IsGroup and IsUser derive from it, and being Protected it
    ''' can only be read or changed through derived classes.
    ''' </summary>
    <Auditable()>
    Protected Overridable Property IdentityType() As IdentityType

    <Auditable("name")>
    Public Overrides Property Name() As String
      Get
        Return MyBase.Name
      End Get
      Set(ByVal value As String)
        ' Blank or whitespace-only names are rejected. Other names are stored trimmed, so " sales
        ' " becomes "sales".
        If String.IsNullOrWhiteSpace(value) Then
          Throw New ArgumentNullException("Name")
        End If

        MyBase.Name = value.Trim()
      End Set
    End Property

    Public Overridable ReadOnly Property DomainName() As String
      Get
        Dim pos As Integer = Me.Name.IndexOf("\")
        ' Everything before the first backslash, uppercased, so "abc\def" gives "ABC". A name with
        ' no backslash has no domain and yields Nothing. "\def" gives an empty string, not
        ' Nothing.
        Return If(pos >= 0, Me.Name.Substring(0, pos).ToUpper(), Nothing)
      End Get
    End Property

    ''' <summary>
    ''' Falls back to the stored, trimmed Name unless a derived type overrides it.
    ''' </summary>
    Public Overridable ReadOnly Property DisplayName() As String
      Get
        Return Name
      End Get
    End Property

    ''' <summary>
    ''' The base never reports built-in. Only an override can return True.
    ''' </summary>
    Public Overridable ReadOnly Property IsBuiltIn() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overridable ReadOnly Property IsGroup() As Boolean
      Get
        ' True for every non-user type, built-in groups included.
        Return Me.IdentityType <> IdentityType.User
      End Get
    End Property

    Public Overridable ReadOnly Property IsUser() As Boolean
      Get
        Return Me.IdentityType = IdentityType.User
      End Get
    End Property

    Private _LastSync As DateTime?

    ''' <summary>
    ''' Carries IgnoreUpdates, which works with the HasIgnoreUpdates marker on the class.
    ''' </summary>
    <Auditable()>
    <IgnoreUpdates()>
    Public Overridable Property LastSync() As DateTime?
      Get
        Return _LastSync
      End Get
      Set(ByVal value As DateTime?)
        _LastSync = value
      End Set
    End Property

#End Region

#Region " Constructors "

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' The base constructor receives name and description first. The identity type is assigned
    ''' afterwards.
    ''' </summary>
    Protected Sub New(ByVal type As IdentityType,
                      ByVal name As String,
                      Optional ByVal desc As String = Nothing)
      MyBase.New(name, desc)
      Me.IdentityType = type
    End Sub

#End Region

#Region " Shared Methods "

    Public Shared Function Count(ByVal domainName As String) As Long
      ' The bound value is the domain followed by "\%", so "ABC" becomes "ABC\%". A Nothing domain
      ' concatenates as empty and yields just "\%".
      Return GetQuery("Identity.Count").
          SetString("domain", domainName & "\%").
          Count()
    End Function

    Public Overridable Function GetAccountName() As String
      ' Splits at the first backslash only, so "a\b\c" returns "b\c". A name without a backslash
      ' is returned whole.
      Dim pos As Integer = Me.Name.IndexOf("\")
      Return If(pos >= 0, Me.Name.Substring(pos + 1), Me.Name)
    End Function

    ''' <summary>
    ''' Computes the same value as the DomainName property, by the same first-backslash rule.
    ''' </summary>
    Public Overridable Function GetDomainName() As String
      Dim pos As Integer = Me.Name.IndexOf("\")
      Return If(pos >= 0, Me.Name.Substring(0, pos).ToUpper(), Nothing)
    End Function

    Public Shared Function Exists(ByVal name As String) As Boolean
      Return GetQuery("Identity.Exists").
          SetString("name", name).
          Exists()
    End Function

    Public Shared Function IsReferencedByACE(ByVal id As Integer) As Boolean
      ' Binds the numeric id and reports whether the named query finds any row.
      Return GetQuery("Identity.IsReferencedByACE").
          SetInt32("id", id).
          Exists()
    End Function

    ''' <summary>
    ''' Matches on the name exactly as passed. It is not trimmed here, unlike the Name setter.
    ''' </summary>
    Public Overloads Shared Function Load(ByVal name As String) As Identity
      Return GetQuery("Identity.Load").
          SetString("name", name).
          Result(Of Identity)()
    End Function

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Each concrete identity supplies its own set of group ids. Being a HashSet, it holds no
    ''' duplicates.
    ''' </summary>
    Public MustOverride Function GetGroupIDs() As HashSet(Of Integer)

#End Region

  End Class

End Namespace
