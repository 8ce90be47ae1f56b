' Property attribute whose Apply tests whether the editor is a MicroEditor and makes no change in
' either case.
Namespace Editors.Modifiers

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class [ReadOnly] : Inherits EditorModifier

        Public Overrides Sub Apply(args As EditorModifierEventArgs)
            Dim editor = TryCast(args.Editor, MicroEditor)
            If editor IsNot Nothing Then
            End If
        End Sub

    End Class

End Namespace
