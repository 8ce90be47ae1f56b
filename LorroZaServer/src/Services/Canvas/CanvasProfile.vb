' Defines the AutoMapper maps between core canvas types and their DTO counterparts, most with
' ReverseMap so each pair converts both ways. Configure first builds the document-level maps,
' including the base Element map, and then calls ConfigureElements to add the element subclasses
' by category. Most element maps call IncludeBase with Element and ElementDTO, so they inherit the
' base member settings and can be chosen when a derived object is mapped through the base types.
' ContextFilter uses two one-way maps because its two sides name the same data differently.
Imports AutoMapper
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Common
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Services.Canvas.Process
Imports LorroZa.Services.Canvas.Views

Namespace Services.Canvas
	Friend NotInheritable Class CanvasProfile
		Inherits Profile

		''' <summary>
		''' AutoMapper runs this when the profile is passed to Mapper.AddProfile, which
		''' CanvasConverter.Register does, so none of these maps exist before that call.
		''' </summary>
		Protected Overrides Sub Configure()
			' create the configurations
			Dim cDocumentContent = CreateMap(Of Core.Canvas.DocumentContent, DocumentDTO)()
			' EntityID on DocumentDTO is left unset when mapping from the core document;
			' ReverseMap then adds the DTO-to-core direction.
			cDocumentContent.ForMember(Function(x) x.EntityID, Sub(x) x.Ignore()).ReverseMap()

			Dim cScript = CreateMap(Of Core.Canvas.DocumentScript, DocumentScriptDTO)()
			cScript.ReverseMap()

			Dim cAction = CreateMap(Of Core.Canvas.Action, ActionDTO)()
			cAction.ReverseMap()

			Dim cActionParameter = CreateMap(Of Core.Canvas.ActionParameter, ActionParameterDTO)()
			cActionParameter.ReverseMap()

			Dim cVariable = CreateMap(Of Core.Canvas.CanvasVariable, CanvasVariableDTO)()
			cVariable.ReverseMap()

			Dim cProperty = CreateMap(Of Core.Canvas.DynamicProperty, DynamicPropertyDTO)()
			cProperty.ReverseMap()

			Dim cElement = CreateMap(Of Core.Canvas.Element, ElementDTO)()
			' HasErrors, IsCreatable and IsDestroyable stay unset on ElementDTO when mapping from
			' core, and every subclass map that calls IncludeBase with this pair inherits those
			' three ignores.
			cElement.ForMember(Function(x) x.HasErrors, Sub(x) x.Ignore()) _
			.ForMember(Function(x) x.IsCreatable, Sub(x) x.Ignore()) _
			.ForMember(Function(x) x.IsDestroyable, Sub(x) x.Ignore()).ReverseMap()

			Dim cContext = CreateMap(Of Core.Canvas.ElementContext, ElementContextDTO)()
			cContext.ReverseMap()

			Dim cError = CreateMap(Of Core.Canvas.ElementError, ElementErrorDTO)()
			cError.ReverseMap()

			'Register Elements
			ConfigureElements()
		End Sub

		''' <summary>
		''' Runs after the Element map has been created in Configure, and every IncludeBase call
		''' made from here refers to that map.
		''' </summary>
		Private Sub ConfigureElements()
			Dim cGroup = CreateMap(Of Core.Canvas.GroupElement, GroupDTO)()
			' A group element gets the same base Element settings as any other element.
			cGroup.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()
			ConfigureCommonElements()
			ConfigureFormElements()
			ConfigureProcessElements()
			ConfigureReportElements()
			ConfigureShapeElements()
			ConfigureViewElements()
		End Sub

		Private Sub ConfigureCommonElements()
			' Each common element pairs a core subclass with its DTO and inherits the Element
			' member rules.
			Dim cButton = CreateMap(Of Core.Canvas.Common.ButtonElement, ButtonDTO)()
			cButton.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cHyperlink = CreateMap(Of Core.Canvas.Common.HyperlinkElement, HyperlinkDTO)()
			cHyperlink.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			' The core ImageButtonElement is paired with ImageDTO; the pairing comes from the
			' explicit type arguments, not from matching names.
			Dim cImage = CreateMap(Of Core.Canvas.Common.ImageButtonElement, ImageDTO)()
			cImage.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cMarkup = CreateMap(Of Core.Canvas.Common.MarkupElement, MarkupDTO)()
			cMarkup.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cText = CreateMap(Of Core.Canvas.Common.TextElement, TextDTO)()
			cText.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()
		End Sub

		Private Sub ConfigureFormElements()
			Dim cFormButton = CreateMap(Of Core.Canvas.Forms.FormButton, FormButtonDTO)()
			cFormButton.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			' FormScript has no IncludeBase, so it maps as a standalone type and gets none of
			' Element's ignored members.
			Dim cScript = CreateMap(Of Core.Canvas.Forms.FormScript, FormScriptDTO)()
			cScript.ReverseMap()

			Dim cIcon = CreateMap(Of Core.Canvas.Forms.EntityIconField, EntityIconFieldDTO)()
			cIcon.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cName = CreateMap(Of Core.Canvas.Forms.EntityNameField, EntityNameFieldDTO)()
			cName.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cDescription = CreateMap(Of Core.Canvas.Forms.EntityDescriptionField, EntityDescriptionFieldDTO)()
			cDescription.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cParent = CreateMap(Of Core.Canvas.Forms.EntityParentField, EntityParentFieldDTO)()
			cParent.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cProcess = CreateMap(Of Core.Canvas.Forms.EntityProcessField, EntityProcessFieldDTO)()
			cProcess.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cBoolean = CreateMap(Of Core.Canvas.Forms.BooleanField, BooleanFieldDTO)()
			cBoolean.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cDateField = CreateMap(Of Core.Canvas.Forms.DateField, DateFieldDTO)()
			cDateField.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cDecimal = CreateMap(Of Core.Canvas.Forms.DecimalField, DecimalFieldDTO)()
			cDecimal.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cInt32 = CreateMap(Of Core.Canvas.Forms.Int32Field, Int32FieldDTO)()
			cInt32.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cInt64 = CreateMap(Of Core.Canvas.Forms.Int64Field, Int64FieldDTO)()
			cInt64.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cString = CreateMap(Of Core.Canvas.Forms.StringField, StringFieldDTO)()
			cString.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			' ListItem is also a plain two-way map with no Element base.
			Dim cItem = CreateMap(Of Core.Canvas.Forms.ListItem, ListItemDTO)()
			cItem.ReverseMap()

			Dim cMultiSelect = CreateMap(Of Core.Canvas.Forms.MultiSelectField, MultiSelectFieldDTO)()
			cMultiSelect.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cSingleSelect = CreateMap(Of Core.Canvas.Forms.SingleSelectField, SingleSelectFieldDTO)()
			cSingleSelect.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cEntity = CreateMap(Of Core.Canvas.Forms.EntityField, EntityFieldDTO)()
			cEntity.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cUser = CreateMap(Of Core.Canvas.Forms.UserField, UserFieldDTO)()
			cUser.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cBatch = CreateMap(Of Core.Canvas.Forms.BatchField, BatchFieldDTO)()
			cBatch.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cText = CreateMap(Of Core.Canvas.Forms.TextField, TextFieldDTO)()
			cText.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()
		End Sub

		Private Sub ConfigureProcessElements()
			' The four process node maps have no IncludeBase, unlike the decision button and
			' process views below, so they pick up no Element rules.
			Dim cDecisionNode = CreateMap(Of Core.Canvas.Process.DecisionNode, DecisionNodeDTO)()
			cDecisionNode.ReverseMap()

			Dim cKeyNode = CreateMap(Of Core.Canvas.Process.KeyNode, KeyNodeDTO)()
			cKeyNode.ReverseMap()

			Dim cStageNode = CreateMap(Of Core.Canvas.Process.StageNode, StageNodeDTO)()
			cStageNode.ReverseMap()

			Dim cStatusNode = CreateMap(Of Core.Canvas.Process.StatusNode, StatusNodeDTO)()
			cStatusNode.ReverseMap()

			Dim cDecision = CreateMap(Of Core.Canvas.Process.DecisionButton, DecisionButtonDTO)()
			cDecision.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cList = CreateMap(Of Core.Canvas.Process.ProcessDecisions, ProcessDecisionsDTO)()
			cList.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cState = CreateMap(Of Core.Canvas.Process.ProcessState, ProcessStateDTO)()
			cState.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cView = CreateMap(Of Core.Canvas.Process.ProcessView, ProcessViewDTO)()
			cView.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()
		End Sub

		Private Sub ConfigureReportElements()
			' ReportElement lives in Core.Reports but is still mapped as a canvas Element
			' subclass.
			Dim cReport = CreateMap(Of Core.Reports.ReportElement, ReportDTO)()
			cReport.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()
		End Sub

		Private Sub ConfigureShapeElements()
			' The shape types come from Core.Canvas.Common but are grouped here, each with the
			' Element base.
			Dim cEllipse = CreateMap(Of Core.Canvas.Common.EllipseElement, EllipseDTO)()
			cEllipse.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cTriangle = CreateMap(Of Core.Canvas.Common.IsoscelesTriangle, IsoscelesTriangleDTO)()
			cTriangle.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cLine = CreateMap(Of Core.Canvas.Common.LineElement, LineDTO)()
			cLine.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cRectangle = CreateMap(Of Core.Canvas.Common.RectangleElement, RectangleDTO)()
			cRectangle.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

			Dim cRight = CreateMap(Of Core.Canvas.Common.RightTriangle, RightTriangleDTO)()
			cRight.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()
		End Sub

		Private Sub ConfigureViewElements()

			Dim cContextFilter = CreateMap(Of Core.Canvas.Views.ContextFilter, ContextFilterDTO)()
			' Params on the DTO is filled from Parameters on the core filter, since the names
			' differ; the CType gives the destination selector the Object type that ForMember
			' takes.
			cContextFilter.ForMember(Function(x) CType(x.Params, Object), Sub(p) p.MapFrom(Function(x) x.Parameters))


			' The DTO-to-core direction is declared as a separate map rather than through
			' ReverseMap, so that it can pair Parameters with Params the other way round.
			Dim cContextFilterDto = CreateMap(Of ContextFilterDTO, Core.Canvas.Views.ContextFilter)()
			cContextFilterDto.ForMember(Function(x) CType(x.Parameters, Object), Sub(p) p.MapFrom(Function(x) x.Params))


			Dim cHistoryView = CreateMap(Of Core.Canvas.Views.EventHistoryView, EventHistoryViewDTO)()
			' The event history view is a normal element subclass with the base Element rules and
			' a reverse map.
			cHistoryView.IncludeBase(Of Core.Canvas.Element, ElementDTO)().ReverseMap()

		End Sub
	End Class
End Namespace
