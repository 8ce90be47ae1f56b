' Memberless marker attribute; its presence on a class can be tested through reflection, e.g. by
' HasFeatureAttribute.
Imports System.Web.Script.Serialization
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports System.Web.Mvc

Namespace Common
    Public Class RequiresMultiPartForm
        Inherits Attribute
    End Class
End Namespace
