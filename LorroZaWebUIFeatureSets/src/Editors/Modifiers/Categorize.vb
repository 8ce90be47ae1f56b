' Property attribute that tags a MicroEditor with the category name given to its constructor,
' storing it both under the "__category" editor attribute and in Category; other editors are
' skipped.
Namespace Editors.Modifiers

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class Categorize : Inherits EditorModifier

        Private _name As String = Nothing


        Public Sub New(name As String)

            _name = name

        End Sub


        Public Overrides Sub Apply(args As EditorModifierEventArgs)
            Dim editor = TryCast(args.Editor, MicroEditor)
            If editor IsNot Nothing Then
                editor.Attributes.Add("__category", _name)
                editor.Category = _name
            End If
        End Sub

    End Class

End Namespace
