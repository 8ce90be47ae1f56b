' Builds a plain model of an entity for views. It copies the ID, name, icon, description, status
' and type name, and the StringLength attributes limit name, icon and description to 255, 50 and
' 1000 characters. GetIcon chooses which icon to show, in order of priority.
Imports System.ComponentModel.DataAnnotations

Namespace Explorer.Entity

Public Class EntityModel

    Sub New()

    End Sub

    Sub New(entity As Core.EntityBase)
        ' An entity that is Nothing is reported as a rule violation before any of its members are
        ' read.
        If entity Is Nothing Then
            Web.RuleViolationManager.Throw("The selected entity no longer exists.")
        End If

        Me.ID = entity.Id
        Me.Name = entity.Name
        Me.Icon = entity.Icon
        Me.Description = entity.Description
        Me.Status = entity.Status
        Me.TypeName = entity.Type.Name

    End Sub

    Public Property ID As Integer

    <StringLength(255)>
    Public Property Name As String

    <StringLength(50)>
    Public Property Icon As String

    <StringLength(1000)>
    Public Property Description As String

    Public Property Status As Core.EntityStatus

    Public Property TypeName As String

    Public Shared Function GetIcon(entity As Core.EntityBase) As String
        Dim result As String = String.Empty
        ' The first true case wins. An entity with a Process uses the process node's icon even
        ' when it has its own icon. Otherwise a non-Nothing Icon is used, even an empty one.
        ' Otherwise the type's icon is used.
        Select Case True
            Case entity.Process IsNot Nothing
                result = CType(entity.Process.Key, Core.Processes.ProcessNode).Icon
            Case entity.Icon IsNot Nothing
                result = entity.Icon
            Case Else
                result = entity.Type.Icon
        End Select

        Return result

    End Function

End Class

End Namespace
