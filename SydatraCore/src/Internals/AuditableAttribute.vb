' Marks classes and properties for auditing. On a class it opts the class into audit procedure
' calls, with Name replacing the default procedure name. On a property, Name replaces the
' parameter name, and IsComponent makes AuditEngine recurse into the property's value instead of
' passing it.
Imports System.Reflection

Namespace Internals
   <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Class, AllowMultiple:=False)>
   Public NotInheritable Class AuditableAttribute
      Inherits Attribute

#Region " Properties "

      Public Property Name As String

      Public Property IsComponent As Boolean = False

#End Region

#Region " Constructors "

      Public Sub New()
         MyBase.New
      End Sub

      Public Sub New(name As String)
         MyBase.New
         Me.Name = name
      End Sub

      Public Sub New(isComponent As Boolean)
         MyBase.New
         Me.IsComponent = isComponent
      End Sub

#End Region

#Region " Methods "

      ''' <summary>
      ''' Returns the first matching attribute or Nothing; by default, inherited attributes are not
      ''' considered.
      ''' </summary>
      Friend Shared Function GetAttribute(cap As ICustomAttributeProvider, Optional inherit As Boolean = False) As AuditableAttribute
         Return CType(cap.GetCustomAttributes(inherit).OfType(Of AuditableAttribute).FirstOrDefault, AuditableAttribute)
      End Function

#End Region

   End Class
End Namespace
