' Toolbox entry in the Data group that passes a new BatchField, with its constructor defaults, as
' the "instance" parameter.
Namespace Forms
    Public Class ToolboxBatchField
        Inherits Design.ToolBoxAction
        Public Sub New()
            MyBase.New("Batch Field", "elements_three.png", "Data", "PDJS.Canvas.Design.ToolBox.BatchFieldAction")
            Me.Parameters.Add("instance", New BatchField)
        End Sub

    End Class
End Namespace
