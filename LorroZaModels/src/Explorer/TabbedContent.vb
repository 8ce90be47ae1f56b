Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Web

Namespace Explorer
Public Class TabbedContent
    Inherits ExplorerContent(Of TabbedForm)

    ''' <summary>
    ''' Construction always ends in a rule violation, so no instance is returned. The factory passes
    ''' that error on to its caller.
    ''' </summary>
    Public Sub New(ByVal entity As EntityBase, ByVal folder As ExplorerFolder)
        MyBase.New(entity, folder)

        Me.TargetEntity = entity
        Me.TargetFolder = folder

        'This control cannot be used explicitly, it exists merely to support(ed) a design only.
        'This design is not supported by LorroZa 5 and this model should never be used
        RuleViolationManager.Throw("No accessible content can be displayed.")
    End Sub
End Class
End Namespace
