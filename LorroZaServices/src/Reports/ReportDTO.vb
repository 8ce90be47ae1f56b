Imports Sydatra.Services
Imports System.Runtime.Serialization

Namespace Reports
	
	''' <summary>
	''' The wire contract is named Report, not ReportDTO. Changing this name, the namespace or any
	''' property name changes the contract the service expects.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="Report")> _
	<HasNotLogged> _
	Public NotInheritable Class ReportDTO

		''' <summary>
		''' Nullable, so a report can be sent with no ID at all.
		''' </summary>
		<DataMember()> _
		Public Property Id() As Int32?

		<DataMember()> _
		Public Property Name() As String

		<DataMember()> _
		Public Property Description() As String

		<DataMember()> _
		Public Property EntityTypeId() As Int32?

		<DataMember()> _
		Public Property IsEnabled() As Boolean

		''' <summary>
		''' Specifies whether this report is HTML-based or if it's a PDF created from a MS Word 
		''' template. If IsHTML is true, then it can be displayed in the HtmlViewer.
		''' </summary>
		<DataMember()> _
		Public Property IsHTML As Boolean

		<DataMember()> _
		Public Property IsThemed() As Boolean

		<DataMember()> _
		Public Property ReportType() As ReportType

		<DataMember()> _
		Public Property ScriptID() As Guid?

		<DataMember()> _
		Public Property ScriptName() As String

		<DataMember()> _
		Public Property TemplateName() As String

		''' <summary>
		''' The raw template bytes travel in full with the rest of the report.
		''' </summary>
		<NotLogged()> _
		<DataMember()> _
		Public Property TemplateContent() As Byte()

		<DataMember()> _
		Public Property CreatedBy() As String

		<DataMember()> _
		Public Property CreatedDate() As Date?

		<DataMember()> _
		Public Property ChangedBy() As String

		<DataMember()> _
		Public Property ChangedDate() As Date?

	End Class


End Namespace
