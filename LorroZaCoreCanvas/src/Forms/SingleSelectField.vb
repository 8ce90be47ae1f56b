' Binds a form field to a single-select list column through a nullable SelectedID and an Items
' list built from the column's selection list. LoadActual reads the stored ID first, then builds
' Items. A disabled entry is then offered only when it is the current selection. Validation
' accepts no selection unless the field is required, and otherwise demands that the ID exists in
' the list. SaveField writes the ID, or Nothing.
#Region " Imports "

Imports System.Runtime.Serialization

Imports Sydatra.Data

Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Queries

#End Region

Namespace Forms

    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace := "http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class SingleSelectField
        Inherits ExtensionField(Of SingleSelectListColumn)

#Region " Properties "

        Public Property Items As List(Of ListItem)

        Public Property SelectedID As Int32?

#End Region

#Region " Load "

        Public Overrides Sub LoadActual(ByVal ctx As ICanvasContext)
            MyBase.LoadActual(ctx)
            If Column IsNot Nothing Then
                ' The selection must be known before LoadListItems, whose filter depends on it.
                Me.SelectedID = GetValue(ctx)
                LoadListItems()
            End If
        End Sub

        Public Overrides Sub LoadDesign()
            ' Items is built here too, so the designer lists the column's entries.
            MyBase.LoadDesign()
            If Column IsNot Nothing Then LoadListItems()
        End Sub

        Private Sub LoadListItems()
            Me.Items = New List(Of ListItem)
            For Each itm In Me.Column.SelectionList.Items
                ' A disabled entry stays only if it equals SelectedID. With SelectedID=7 and entry
                ' 7 disabled, entry 7 is still listed, while other disabled entries are dropped.
                ' In LoadDesign no value is read, so a disabled entry survives only if SelectedID
                ' is already set.
                If itm.IsDisabled AndAlso (Not Me.SelectedID.HasValue OrElse Me.SelectedID.Value <> itm.ID) Then Continue For

                Dim item As New ListItem With {
                    .ID = itm.ID,
                    .Icon = itm.Icon,
                    .Label = itm.Label
                }

                Me.Items.Add(item)
            Next
        End Sub

#End Region

#Region " Save "

        Public Overrides Function SaveField(ByVal ctx As ICanvasContext) As Boolean
            If Not MyBase.SaveField(ctx) Then Return False

            SetValue(ctx, Me.SelectedID)

            Return True
        End Function

        Public Overrides Function ValidateField() As Boolean
            If Not MyBase.ValidateField() Then Return False

            If Not Me.SelectedID.HasValue Then
                If Me.IsRequired Then Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, Me.GetLabel())
            ElseIf Not Me.Column.SelectionList.Items.ContainsID(Me.SelectedID.Value) Then
                Throw New ValidationException(My.Resources.LIST_ITEM_NOT_FOUND)
            End If
            Return True
        End Function

#End Region

#Region " Helper "

        Private Function GetValue(ByVal ctx As ICanvasContext) As Int32?
            Dim value = ctx.GetObject(Me.Column)
            ' A null stored value maps to an empty Int32?, and anything else goes through CInt.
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
