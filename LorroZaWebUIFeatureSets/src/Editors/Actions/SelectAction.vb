' Holds a private ModelConfiguration subclass whose constructor accepts a SelectAction but stores
' nothing.
Namespace Editors.Actions

    Public Class SelectAction

      
        Private Class SelectModelConfiguration : Inherits ModelConfiguration


            Public Sub New(config As SelectAction)

            End Sub


        End Class


    End Class
End Namespace
