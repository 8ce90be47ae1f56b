' Binds a form field to a multi-select list column. SelectedIDs holds the chosen item IDs, and
' Items holds the entries offered for display. LoadActual reads the stored ID list before building
' Items, because building Items consults the selection. ValidateField requires every chosen ID to
' exist in the column's selection list. SaveField writes the list back unchanged.
#Region " Imports "

Imports System.Runtime.Serialization

Imports Sydatra.Data

Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Queries

#End Region

Namespace Forms

    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace := "http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class MultiSelectField
        Inherits ExtensionField(Of MultiSelectListColumn)

#Region " Properties "

        Public Property Items As List(Of ListItem)

        Public Property SelectedIDs As List(Of Int32)

#End Region

#Region " Load "

        Public Overrides Sub LoadActual(ByVal ctx As ICanvasContext)
            MyBase.LoadActual(ctx)
            If Column IsNot Nothing Then
                ' This must run before LoadListItems, which keeps disabled entries only when they
                ' are selected.
                Me.SelectedIDs = GetValue(ctx)
                LoadListItems()
            End If
        End Sub

        Public Overrides Sub LoadDesign()
            MyBase.LoadDesign()
            If Column IsNot Nothing Then LoadListItems()
        End Sub

        Private Sub LoadListItems()
            Me.Items = New List(Of ListItem)
            For Each itm In Me.Column.SelectionList.Items
                ' Disabled entries are skipped unless already selected, and a Nothing selection
                ' counts as "not selected". With entries 1 (enabled), 2 and 3 (both disabled) and
                ' selection {3}, Items holds 1 and 3.
                If itm.IsDisabled AndAlso Not If(Me.SelectedIDs?.Contains(itm.ID), False) Then Continue For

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

            ' An empty list is stored as is, not converted to Nothing.
            SetValue(ctx, Me.SelectedIDs)

            Return True
        End Function

        Public Overrides Function ValidateField() As Boolean
            If Not MyBase.ValidateField() Then Return False

            ' Nothing and an empty list both count as no selection.
            If Me.SelectedIDs Is Nothing OrElse Me.SelectedIDs.Count = 0 Then
                If Me.IsRequired Then Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, Me.GetLabel())
            Else
                ' Duplicate IDs pass, provided each one is found in the list.
                For Each id As Integer In Me.SelectedIDs
                    If Not Me.Column.SelectionList.Items.ContainsID(id) Then
                        Throw New ValidationException(My.Resources.LIST_ITEM_NOT_FOUND)
                    End If
                Next
            End If

            Return True
        End Function

#End Region

#Region " Helper "

        Private Function GetValue(ByVal ctx As ICanvasContext) As List(Of Int32)
            ' DirectCast lets a stored Nothing through, but throws InvalidCastException for any
            ' other type than List(Of Int32).
            Return DirectCast(ctx.GetObject(Me.Column), List(Of Int32))
        End Function

        Private Sub SetValue(ByVal ctx As ICanvasContext, ByVal val As List(Of Int32))
            ctx.SetObject(Me.Column, val)
        End Sub

#End Region

    End Class

End Namespace
