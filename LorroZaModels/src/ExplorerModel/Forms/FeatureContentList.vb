' Edits the settings of a folder's ContentListForm. Populate copies the form's values into the
' feature's properties, and Save writes them back. DoubleClickMode is held as an Integer so it can
' pass to and from the client.
Namespace ExplorerModel.Forms

  Public Class FeatureContentList
    Inherits Common.Feature(Of Core.Explorer.ExplorerFolder)

    Public Property AllowCreateEntity As Boolean

    Public Property PromptAfterCreate As Boolean

    Public Property DoubleClickMode As Integer

    Public Overrides Sub Populate()
      ' CType throws InvalidCastException unless the form is a ContentListForm, which
      ' MeetsLoadConditions checks.
      With CType(Target.Form, Core.Explorer.ContentListForm)
        Me.AllowCreateEntity = .AllowCreateEntity
        Me.PromptAfterCreate = .PromptAfterCreate
        Me.DoubleClickMode = .DoubleClickMode
      End With
    End Sub

    Public Overrides Sub Save()
      With CType(Target.Form, Core.Explorer.ContentListForm)
        .AllowCreateEntity = Me.AllowCreateEntity
        .PromptAfterCreate = Me.PromptAfterCreate
        ' VB converts any Integer to the enum without range checking, so an unknown value is
        ' stored as is.
        .DoubleClickMode = CType(Me.DoubleClickMode, Core.Explorer.DoubleClickMode)
      End With
    End Sub

    Public Overrides Function MeetsLoadConditions() As Boolean
      Return Target IsNot Nothing AndAlso Target.Form IsNot Nothing AndAlso TypeOf Target.Form Is Core.Explorer.ContentListForm
    End Function

    Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
      Return New Dictionary(Of String, Object) From {
            {"allowCreateEntity", Me.AllowCreateEntity},
            {"promptAfterCreate", Me.PromptAfterCreate},
            {"doubleClickMode", Me.DoubleClickMode}
        }
    End Function

  End Class

End Namespace
