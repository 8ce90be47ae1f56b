' Loads, generates and maps canvas variables whose records are stored as a JSON array in the
' arbiter's "variables" property. OnLoad parses that list and picks the entry whose Id equals the
' arbiter's ID, and OnGenerate supplies defaults for a new entry. OnCreate and OnCommit both copy
' the incoming DTO onto Target through MapToUio. The DTO and the UI object share the
' CanvasVariable type, so the two mapping methods are field-for-field copies in opposite
' directions.
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Variables
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.FeatureSets
Imports Newtonsoft.Json

Namespace Canvas

    Public Class CanvasVariableArbiter
        Inherits ArbiterIdOfGuid(Of CanvasVariable, CanvasVariable)

#Region " Private Variables "
        Private _list As List(Of CanvasVariable)

#End Region

#Region " Public Properties "
        ''' <summary>
        ''' Each read re-runs EnsureVariableList, so the JSON is parsed again on every access and
        ''' the list is rebuilt; nothing in this class writes changes to the list back into the
        ''' property.
        ''' </summary>
        Public ReadOnly Property Variables As List(Of CanvasVariable)
            Get
                EnsureVariableList()
                Return _list
            End Get
        End Property

#End Region

#Region " ResourceManager Overrides "
        Protected Overrides Function OnLoad() As CanvasVariable
            ' Returns Nothing when no entry has a matching Id, including when the stored JSON is
            ' absent or unreadable and the list is empty.
            Return Variables.Where(Function(o) o.Id = MyBase.ID.Value).FirstOrDefault
        End Function

        Protected Overrides Function OnGenerate() As CanvasVariable
            ' A new variable gets a fresh Guid and starts as a non-nullable local String variable.
            Return New CanvasVariable() With {.Id = Guid.NewGuid,
                                              .IsNullable = False,
                                              .Type = VariableType.String,
                                              .Source = VariableSource.Local}
        End Function

        Protected Overrides Sub OnCreate(dto As CanvasVariable)
            MapToUio(dto, Target)
        End Sub

        Protected Overrides Sub OnCommit(dto As CanvasVariable)
            MapToUio(dto, Target)
        End Sub
#End Region

#Region " Private Methods "
        ''' <summary>
        ''' Any exception from reading or parsing the property is swallowed, and the fallback on the
        ''' last step replaces a Nothing result with an empty list.
        ''' </summary>
        Private Sub EnsureVariableList()
            Try
                Dim json As String = Me.Properties.GetValue(Of String)("variables")
                _list = JsonConvert.DeserializeObject(Of List(Of CanvasVariable))(json)
            Catch ex As Exception
            End Try
            _list = If(_list, New List(Of CanvasVariable))
        End Sub

        ''' <summary>
        ''' Copies every field one by one, so a property added to CanvasVariable must be added here
        ''' and in MapToUio or it will not be carried across.
        ''' </summary>
        Protected Overrides Sub MapToDto(uio As CanvasVariable, dto As CanvasVariable)
            dto.Id = uio.Id
            dto.Description = uio.Description
            dto.IsNullable = uio.IsNullable
            dto.LocalValue = uio.LocalValue
            dto.Name = uio.Name
            dto.Source = uio.Source
            dto.SystemVariableId = uio.SystemVariableId
            dto.SystemVariableName = uio.SystemVariableName
            dto.Type = uio.Type
            dto.Value = uio.Value
        End Sub

        Protected Overrides Sub MapToUio(dto As CanvasVariable, uio As CanvasVariable)
            uio.Id = dto.Id
            uio.Description = dto.Description
            uio.IsNullable = dto.IsNullable
            uio.LocalValue = dto.LocalValue
            uio.Name = dto.Name
            uio.Source = dto.Source
            uio.SystemVariableId = dto.SystemVariableId
            uio.SystemVariableName = dto.SystemVariableName
            uio.Type = dto.Type
            uio.Value = dto.Value
        End Sub

        Private Function getRecordByID(id As Guid) As CanvasVariable
            Return Variables.Where(Function(o) o.Id = id).FirstOrDefault
        End Function

        Private Function getRecordByName(name As String) As CanvasVariable
            Return Variables.Where(Function(o) (o.Name.ToLower() = name)).FirstOrDefault
        End Function
#End Region

    End Class
End Namespace
