' Declares five shape elements as empty sealed subclasses of Element. They add no members, so
' their data, loading and saving all come from the base class. Each carries its own data contract
' type in the shared canvas namespace.
Imports System.Runtime.Serialization

Namespace Elements

<DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")> Public NotInheritable Class EllipseElement : Inherits Element

End Class

<DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")> Public NotInheritable Class IsoscelesTriangle : Inherits Element

End Class

<DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")> Public NotInheritable Class LineElement : Inherits Element

End Class

<DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")> Public NotInheritable Class RectangleElement : Inherits Element

End Class

<DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")> Public NotInheritable Class RightTriangle : Inherits Element

End Class

End Namespace
