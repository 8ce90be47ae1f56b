' Enumerates line cap shapes with explicit integer values; None, at zero, is the default value of
' the enum.
Namespace Shapes

Public Enum LineCapShape
    None = 0
    Circle = 1
    Square = 2
    Triangle = 3
End Enum

End Namespace
