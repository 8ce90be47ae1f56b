Imports LorroZa.Services
Imports LorroZa.Services.Canvas
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.Transactions
Imports Sydatra.Data

Namespace Forms

    ''' <summary>
    ''' Represents a <see cref="LorroZa.Core.EntityBase.Parent"/> field. Can be added to forms
    ''' designed to create or edit <see cref="EntityComponent"/>s.
    ''' </summary>
    <AllowedTypes(CanvasType.Form, CanvasType.Wizard, CanvasType.Layout)>
    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
    Public NotInheritable Class EntityParentField
        Inherits BuiltInField

        Private Const DEFAULT_LABEL As String = "Parent"

        ''' <summary>
        ''' Get or set the ID of the selected parent or null if not selected.
        ''' </summary>
        Public Property ParentID As Integer?

        ''' <summary>
        ''' Get or set the name of the selected parent.
        ''' </summary>
        Public Property ParentName As String

        ''' <summary>
        ''' Get or set the icon of the selected parent's type.
        ''' </summary>
        Public Property ParentTypeIcon As String

        ''' <summary>
        ''' Get or set the selected parent's type.
        ''' </summary>
        Public Property ParentTypeName As String

        ''' <summary>
        ''' Get or set the ID of the <see cref="LorroZa.Core.EntityBase.Type"/>.
        ''' </summary>
        Public Property EntityTypeID As Integer

        ''' <summary>
        ''' Get or set whether the current parent is required by the type.
        ''' </summary>
        Public Property IsRequiredByType As Boolean

        ''' <summary>
        ''' The type comes from the entity or, for a new record, from ctx.EntType. One of them must
        ''' be set, or et.Id fails. A type that is not root always demands a parent.
        ''' </summary>
        Public Overrides Sub LoadActual(ByVal ctx As ICanvasContext)

            MyBase.LoadActual(ctx)
            Me.DefaultLabel = EntityParentField.DEFAULT_LABEL

            Dim e As EntityBase = ctx.GetEntity()

            Dim et As EntityType = If(e?.Type, ctx.EntType)
            Me.EntityTypeID = et.Id

            If (Not et.IsRoot) Then
                Me.IsRequiredByType = True
            End If

            ' Uses indexer assignment, so a parent type listed twice overwrites its entry instead
            ' of throwing.
            Dim pt As New Dictionary(Of Integer, String)()

            For Each t As EntityType In et.GetParentTypes()
                pt(t.Id) = t.Name
            Next

            ' A type with no allowed parent types cannot take a parent, so the field is locked.
            If (pt.Count = 0) Then
                Me.IsDisabled = True
            End If

            Dim p As EntityBase

            If (Not e Is Nothing) Then
                p = e.GetParent()

            Else
                ' A preset parent from the context is kept and locked only if its type is an
                ' allowed parent type. Otherwise it is dropped and the user picks one.
                p = ctx.Parent
                If (Not p Is Nothing) Then

                    If (pt.ContainsKey(p.Type.Id)) Then
                        Me.IsDisabled = True

                    Else
                        p = Nothing
                    End If
                End If
            End If

            If (p Is Nothing) Then

                ' With a single allowed parent type, the label names it, e.g. "Account".
                If (pt.Count = 1) Then
                    Me.DefaultLabel = pt.Values.First()
                End If

                Return

            Else

                ' A record that already has a parent, or has a valid preset, shows it read-only.
                Me.IsDisabled = True
                Me.DefaultLabel = p.Type.Name
                Me.ParentID = p.Id
                Me.ParentName = p.Name
                Me.ParentTypeIcon = p.Type.Icon
                Me.ParentTypeName = p.Type.Name
            End If
        End Sub

        Public Overrides Sub LoadDesign()

            MyBase.LoadDesign()
            Me.DefaultLabel = EntityParentField.DEFAULT_LABEL
        End Sub

        Public Overrides Function SaveField(ByVal ctx As ICanvasContext) As Boolean

            If (Not MyBase.SaveField(ctx)) Then
                Return False
            End If

            Dim e As EntityBase = ctx.GetEntity()
            If (e Is Nothing) Then
                Throw New ValidationException(My.Resources.ENTITY_NOT_FOUND)
            End If

            ' An existing parent is never replaced here, which matches the locked display.
            If (e.HasParent) Then
                Return True
            End If

            Dim p As EntityBase

            If (Not Me.ParentID.HasValue) Then

                ' Leaving the field empty is accepted only for a root type on a field that is not
                ' required.
                If (Not e.Type.IsRoot OrElse Me.IsRequired) Then
                    Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, Me.GetLabel())
                End If
                Return True
            Else

                p = ctx.GetEntity(Me.ParentID.Value, 0)
                If (p Is Nothing) Then
                    Throw New ValidationException(My.Resources.PARENT_NOT_FOUND)

                Else

                    ' IsActive False together with InActive False is reported as being in the
                    ' Recycle Bin.
                    If (Not p.IsActive) Then

                        If (p.InActive) Then
                            Throw New ValidationException("The selected parent is not active.")

                        Else
                            Throw New ValidationException("The selected parent is in the Recycle Bin.")
                        End If
                    End If
                End If

                ' The parent's type must be linked to this record's type. The user also needs the
                ' permission to add children to the parent.
                If (EntityTypeLink.Load(p.Type.Id,
                                            e.Type.Id) Is Nothing) Then
                    Throw New ValidationException("The selected parent is not valid for this entity.")
                End If

                If (Not p.ACL.HasPermissions(Services.Security.Permissions.Entity.AddChildren, Nothing)) Then
                    Throw New ValidationException("You do not have permission to add children to '{0}'.", p.Name)
                End If
            End If

            p.Components.Add(e)
            CurrentSession.Flush()
            Return True
        End Function
    End Class
End Namespace
