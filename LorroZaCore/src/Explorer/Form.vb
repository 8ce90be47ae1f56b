Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security
Imports LorroZa.Core.Queries

Namespace Explorer
''' <summary>
''' Represents an Explorer Form. This is an abstract class.
''' </summary>
Public MustInherit Class Form : Inherits AuditInfoBase(Of Form, Integer)

    Private _formType As FormType
    ''' <summary>
    ''' Starts empty so ExtProperties is never Nothing, even before any XML is assigned.
    ''' </summary>
    Private _formProps As FormProperties = New FormProperties

    ''' <summary>
    ''' Gets the name of this Explorer Form type.
    ''' </summary>
    ''' <value>The name of this Explorer Form type.</value>
    Public MustOverride ReadOnly Property FormClass As String

    ''' <summary>
    ''' Gets the Form Type of this form.
    ''' </summary>
    <Auditable("formTypeId")> _
    Public Overridable Property FormType As FormType
        Get
            Return _formType
        End Get
        Protected Set(value As FormType)
            _formType = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the collection of Extended properties for this form.
    ''' </summary>
    ''' <value>The collection of Extended properties for this form.</value>
    Protected Overridable ReadOnly Property ExtProperties As FormProperties
        Get
            Return _formProps
        End Get
    End Property

    <Auditable("extProps")> _
    Protected Overridable Property ExtPropertiesXML As String
        Get
            ' An empty property set is stored as Nothing rather than as an empty XML document.
            Return If(_formProps.Count = 0, Nothing, ContractSerializer.ToXML(_formProps, False))
        End Get
        Set(value As String)
            ' Nothing or whitespace gives a fresh empty set, so an empty set written as Nothing
            ' reads back the same.
            If String.IsNullOrWhiteSpace(value) Then
                _formProps = New FormProperties
            Else
                _formProps = ContractSerializer.FromXML(Of FormProperties)(value)
            End If
        End Set
    End Property

    ' hide constructor
    Protected Sub New()
    End Sub

    ' hide constructor
    Protected Sub New(ByVal formType As FormType)

        MyBase.New()

        ' The match is exact: the Form Type's class must be this runtime type, so a subclass of
        ' the mapped class is rejected too.
        If formType Is Nothing Then
            Throw New ArgumentNullException("formType")
        ElseIf Not formType.IsFormType(Me.GetType) Then
            Throw New ArgumentException("Invalid FormType!", "formType")
        End If

        Me.FormType = formType

    End Sub

    ''' <inheritdoc/>
    Public Overrides Sub Delete()
        ' A form whose Id is still 0 is treated as never persisted, and deletion is skipped.
        If Me.Id = 0 Then Exit Sub
        ' The folder's reference is cleared first so the folder is not left pointing at the
        ' deleted form.
        Dim ef As ExplorerFolder = Me.GetFolder
        If ef IsNot Nothing Then
            ef.Form = Nothing
        End If
        MyBase.Delete()
    End Sub

    ' public API
    Public Overridable Function GetEntityType() As EntityType
        ' Throws NullReferenceException when the form has no folder, a case GetFolder can return,
        ' as Delete shows.
        Return GetFolder.EntityType
    End Function

    ' public API
    Public Overridable Function GetEntityTypeID() As Integer
        Return Me.GetFolder.EntityType.Id
    End Function

    ' public API
    Public Overridable Function GetFolder() As ExplorerFolder
        Return Form.GetQuery("Form.GetFolder") _
            .SetInt32("id", Me.Id) _
            .Result(Of ExplorerFolder)()
    End Function

End Class
End Namespace
