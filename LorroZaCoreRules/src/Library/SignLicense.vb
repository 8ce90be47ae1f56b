' String term that takes XML text from its single sub-term, validates it against the licensing
' schema, signs it with an XML signature and returns the signed document as text. Blank or missing
' input yields Nothing rather than an error. The factory marks the term restricted.
Imports Sydatra.Core.Extensions
Imports Sydatra.Rules.Internals
Imports System.Xml.Linq

Namespace Library
  Friend NotInheritable Class SignLicense
    Inherits Sydatra.Rules.Internals.StringTerm

    Private ReadOnly Target As Sydatra.Rules.Internals.Term

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)

      Me.Target = node.SubTerms(0)
    End Sub

    Protected Overrides Function GetStringValue(ByVal ctx As Sydatra.Rules.Context) As String
      Dim result As String
      Dim xml As String = Me.Target.GetString(ctx)

      If (String.IsNullOrWhiteSpace(xml)) Then
        result = Nothing
      Else
        ' Parse and validation errors propagate, so malformed or schema-invalid XML is never
        ' signed.
        Dim doc As XDocument = XDocument.Parse(xml)

        Sydatra.Core.Licensing.SchemaValidator.Validate(doc)

        Dim xmlDoc As System.Xml.XmlDocument = doc.ToXmlDocument()

        ' The output is read from xmlDoc after this call, so whatever Sign changes on that object
        ' is what gets returned.
        Sydatra.Core.Security.XmlSignature.Sign(xmlDoc)

        result = xmlDoc.Format(False)
      End If

      Return result
    End Function


    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.TermFactory

      Public Sub New()
        MyBase.New("sign-license", 1, 1)

        MyBase.IsRestricted = True
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Term
        Return New SignLicense(node)
      End Function

    End Class

  End Class
End Namespace
