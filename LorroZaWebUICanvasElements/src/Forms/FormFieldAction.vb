' Registers a toolbox action whose parameters carry a map from field-type keys to new field
' element instances, built in each constructor call.
Imports LorroZa.Services.PortfolioRecord
Imports LorroZa.Web.UI.Canvas.Design

Namespace Forms
	Public Class FormFieldAction
		Inherits ToolBoxAction

		Public Sub New()
			MyBase.New("Form Field", "text_field.png", "Data", "PDJS.Canvas.Design.ToolBox.FormFieldAction")
			Parameters.Add("FieldMap", GetFieldMap())
		End Sub

		''' <summary>
		''' Each call creates new element instances; a repeated key would make Add throw
		''' ArgumentException.
		''' </summary>
		Private Function GetFieldMap() As Dictionary(Of String, Element)
			Dim result As New Dictionary(Of String, Element)

			Dim fields As New Dictionary(Of String, Element)

			fields.Add("boolean", New BooleanField)
			fields.Add("datetime", New DateField)
			fields.Add("decimal", New DecimalField)
			fields.Add("description", New EntityDescriptionField)
			fields.Add("name", New EntityNameField)
			fields.Add("process", New EntityProcessField)
			fields.Add("entity", New EntityField)
			fields.Add("int32", New Int32Field)
			fields.Add("int64", New Int64Field)
			fields.Add("multi", New MultiSelectField)
			fields.Add("single", New SingleSelectField)
			fields.Add("string", New StringField)
			fields.Add("user", New UserField)
			fields.Add("parent", New EntityParentField)
			fields.Add("icon", New EntityIconField)

			' Copies into a second dictionary with the same keys and the same instance references;
			' no element is cloned.
			For Each key As String In fields.Keys
				result.Add(key, fields(key))
			Next

			Return result
		End Function
	End Class
End Namespace
