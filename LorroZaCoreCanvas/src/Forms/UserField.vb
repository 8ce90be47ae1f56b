' Binds a form field to a user column. UserID holds the stored user, and UserName holds that
' user's display name. LoadActual also fills ViewID from the column's view and derives ViewStateID
' from the current user and that view. A stored ID whose user cannot be loaded is cleared, so a
' following SaveField writes Nothing to the column. Validation checks only that an ID is present
' when the field is required.
#Region " Imports "

Imports System.Runtime.Serialization

Imports Sydatra.Core

Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security

#End Region

Namespace Forms

    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace := "http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class UserField
        Inherits ExtensionField(Of UserColumn)

#Region " Properties "

        Public Property UserID As Int32?

        Public Property UserName As String

        Public Property ViewID As Int32

        Public Property ViewStateID As String

#End Region

#Region " Load "

        Public Overrides Sub LoadActual(ByVal ctx As ICanvasContext)
            MyBase.LoadActual(ctx)
            If Column IsNot Nothing Then
                Me.UserID = GetValue(ctx)
                If Me.UserID.HasValue Then
                    Dim usr = User.Load(Me.UserID.Value)
                    ' A missing user clears UserID, and UserName then stays unset.
                    If usr Is Nothing Then
                        Me.UserID = Nothing
                    Else
                        Me.UserName = usr.DisplayName
                    End If
                End If
                Me.ViewID = Me.Column.View.ID
                ' ViewStateID depends on both the current user and the column's view, so it
                ' differs per user for the same view.
                Dim provider = New ViewStateIDProvider() With
                {
                    .UserID = ctx.GetCurrentUserID(),
                    .ViewID = Me.ViewID
                }

                Me.ViewStateID = provider.GetID()
            End If
        End Sub

#End Region

#Region " Save "

        Public Overrides Function SaveField(ByVal ctx As ICanvasContext) As Boolean
            If Not MyBase.SaveField(ctx) Then Return False

            Me.SetValue(ctx, Me.UserID)

            Return True
        End Function

        Public Overrides Function ValidateField() As Boolean
            If Not MyBase.ValidateField() Then Return False

            ' Only presence is checked. Whether the ID matches an existing user is not checked
            ' here.
            If Not Me.UserID.HasValue AndAlso Me.IsRequired Then Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, Me.GetLabel())

            Return True
        End Function

#End Region

#Region " Helper "

        Private Function GetValue(ByVal ctx As ICanvasContext) As Int32?
            Dim value = ctx.GetObject(Me.Column)
            If value Is Nothing Then Return Nothing

            Return CInt(value)
        End Function

        Private Sub SetValue(ByVal ctx As ICanvasContext, ByVal val As Int32?)
            If val.HasValue Then
                ctx.SetObject(Me.Column, val.Value)
            Else
                ctx.SetObject(Me.Column, Nothing)
            End If
        End Sub

#End Region

    End Class

End Namespace
