Imports System.Runtime.Serialization
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Extensions

Namespace Forms
    ''' <summary>
    ''' Shared base for fields bound to a custom column, holding the column's identity and cached
    ''' details.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.fieldforms.example/v6.0.0/canvas")>
    Public MustInherit Class ExtensionField
        Inherits FormField

        ' The ID of the associated Column.
        <DataMember(Order:=1)>
        Public Property ColumnID As Integer

        ' The name of the Column. We store it with the item to cache the value
        ' should the column name ever change.
        <DataMember(Order:=2)>
        Public Property ColumnName As String
            Get
                ' ColumnName and the base DefaultLabel use the same storage, so setting one
                ' changes the other.
                Return MyBase.DefaultLabel
            End Get
            Set(value As String)
                MyBase.DefaultLabel = value
            End Set
        End Property

        ' Denotes whether the field is read-only.
        <DataMember(Order:=3)>
        Public Property IsReadOnly As Boolean

        Public Property ColumnCustomID As String
        Public Property ColumnIsReadOnly As Boolean
        Public Property ColumnIsUnique As Boolean
        Public Property ColumnTooltip As String

        Public Property ExtensionCustomID As String
        Public Property ExtensionName As String

        Public Overrides Property InBatch As Boolean

#Region " SAVE METHODS "
        Public Overrides Function SaveDesign() As Boolean
            Return MyBase.SaveDesign() AndAlso IsValid(ColumnName)
        End Function

        Protected Overrides Sub HashProperties(ihash As Sydatra.Core.Security.IncrementalHash)
            MyBase.HashProperties(ihash)
            ' Only ColumnID enters this hash, so renaming the column does not change it.
            ihash.Apply(ColumnID)
        End Sub

        Protected Overrides Sub HashDynamicProperties(ihash As Sydatra.Core.Security.IncrementalHash)
            MyBase.HashDynamicProperties(ihash)
            ' All extension fields can be made read-only via the ReadOnly dynamic property.
            ihash.Apply(Me.IsReadOnly)
        End Sub
#End Region

#Region " DYNAMIC METHODS "
        Protected Overrides Sub UpdateProperty(dynamic As DynamicProperty, cvar As CanvasVariable)
            MyBase.UpdateProperty(dynamic, cvar)

            ' The IsReadOnly property is common to all extension fields, 
            ' so be a good boy and abstract it to the common class.
            If dynamic.Matches("IsReadOnly") AndAlso cvar.Value IsNot Nothing Then
                Me.IsReadOnly = CBool(cvar.Value)
            End If
        End Sub
#End Region

    End Class

    <DataContract(Namespace:="http://schemas.fieldforms.example/v6.0.0/canvas")>
    Public MustInherit Class ExtensionField(Of T As ExtensionColumn)
        Inherits ExtensionField

        ''' <summary>
        ''' Set by InitColumn. It is Nothing before that, and also when the column cannot be loaded.
        ''' </summary>
        Protected Property Column As T

#Region " LOAD METHODS "
        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            MyBase.LoadActual(ctx)
            If InitColumn() Then
                ' Without write permission the field loads disabled, and SaveField also refuses,
                ' so both checks must stay in step.
                If Not ctx.HasPermissions(Services.Security.Permissions.Entity.EditFormData) Then
                    MyBase.IsDisabled = True
                End If
                If String.IsNullOrWhiteSpace(Me.Tooltip) Then
                    Me.Tooltip = ColumnTooltip
                End If
            End If
        End Sub

        Public Overrides Sub LoadDesign()
            MyBase.LoadDesign()
            InitColumn()
        End Sub
#End Region

#Region " SAVE METHODS "
        Public Overrides Function SaveField(ctx As ICanvasContext) As Boolean
            If Not MyBase.SaveField(ctx) Then Return False

            ' If we don't have write permissions on the extension's container, don't save it.
            If Not ctx.HasPermissions(Services.Security.Permissions.Entity.EditFormData) Then Return False

            Return True
        End Function

        Public Overrides Function ValidateField() As Boolean
            If Not MyBase.ValidateField Then Return False
            If Not InitColumn(True) Then Return False
            ' A field made read-only by its column or by the dynamic property returns False
            ' without raising an error.
            If Me.ColumnIsReadOnly OrElse Me.IsReadOnly Then Return False
            Return True
        End Function

        ''' <summary>
        ''' The field's column by its ID; a column of another kind than the field's counts as not found.
        ''' </summary>
        Private Function LoadColumn() As T
            Return TryCast(ExtensionColumn.Load(ColumnID), T)
        End Function

        ''' <summary>
        ''' During validation a missing column throws. During loading it is recorded with AddError,
        ''' and the field stays unbound.
        ''' </summary>
        Private Function InitColumn(Optional validate As Boolean = False) As Boolean
            Column = LoadColumn()
            If Column Is Nothing Then
                If validate Then
                    Throw New ValidationException(My.Resources.FIELD_COLUMN_NOT_FOUND, ColumnName)
                Else
                    AddError(My.Resources.FIELD_COLUMN_NOT_FOUND, ColumnName)
                    Return False
                End If
            End If

            ' Once we load the column, we store the attached extension with the column.
            ColumnName = Column.Name
            ColumnCustomID = Column.CustomId
            ColumnTooltip = Column.Tooltip
            ColumnIsReadOnly = Column.IsReadOnly
            ColumnIsUnique = Column.IsUnique

            ExtensionName = Column.Extension.Name
            ExtensionCustomID = Column.Extension.CustomId

            Return True
        End Function
#End Region

    End Class
End Namespace
