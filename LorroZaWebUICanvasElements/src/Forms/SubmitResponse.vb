' Defines the results of form submissions: a base response with a map of validation errors and a
' separate flag, and sealed variants that add ids for an entity, a file or a list row. The flag is
' stored on its own and never computed from the map, so code that fills the map must set it too.
Imports System
Imports System.Web.Mvc

Namespace Forms

    Public Class SubmitResponse
        Inherits ScriptResponse
        Private _ValidationErrors As ValidationErrors
        Private _HasValidationErrors As Boolean

        Sub New()
            ' The implicit constructors of the derived classes call this one, so every variant
            ' starts with an empty map, though the setter can still replace it with Nothing.
            ValidationErrors = New ValidationErrors()
        End Sub

        Property ValidationErrors As ValidationErrors
            Get
                Return _ValidationErrors
            End Get
            Set(ByVal Value As ValidationErrors)
                _ValidationErrors = Value
            End Set
        End Property

        Property HasValidationErrors As Boolean
            Get
                Return _HasValidationErrors
            End Get
            Set(ByVal Value As Boolean)
                _HasValidationErrors = Value
            End Set
        End Property

    End Class

    Public NotInheritable Class EntityResponse
        Inherits SubmitResponse
        Private _EntityId As Integer
        Private _EntityName As String

        Property EntityId As Integer
            Get
                Return _EntityId
            End Get
            Set(ByVal Value As Integer)
                _EntityId = Value
            End Set
        End Property

        Property EntityName As String
            Get
                Return _EntityName
            End Get
            Set(ByVal Value As String)
                _EntityName = Value
            End Set
        End Property

    End Class

    Public NotInheritable Class FileResponse
        Inherits SubmitResponse
        Private _FileId As Integer

        Property FileId As Integer
            Get
                Return _FileId
            End Get
            Set(ByVal Value As Integer)
                _FileId = Value
            End Set
        End Property

    End Class

    Public NotInheritable Class ListResponse
        Inherits SubmitResponse
        ''' <summary>
        ''' Pairs an entity id with a row id, and both default to 0 until set.
        ''' </summary>
        Private _EntityId As Integer
        Private _RowID As Integer

        Property EntityId As Integer
            Get
                Return _EntityId
            End Get
            Set(ByVal Value As Integer)
                _EntityId = Value
            End Set
        End Property

        Property RowID As Integer
            Get
                Return _RowID
            End Get
            Set(ByVal Value As Integer)
                _RowID = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Adds no members; it differs from the base only as its own type.
    ''' </summary>
    Public NotInheritable Class ValidateResponse
        Inherits SubmitResponse

    End Class

    ''' <summary>
    ''' Keys are unique, so Add throws on a repeated key while the indexer overwrites the value.
    ''' </summary>
    Public Class ValidationErrors
        Inherits Dictionary(Of String, String)

    End Class


End Namespace
