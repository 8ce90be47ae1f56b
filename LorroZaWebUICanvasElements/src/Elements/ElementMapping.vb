' Registers AutoMapper conversions between the canvas UI element types and their service-side
' DTOs, so elements can be sent to and loaded from the service layer. Configure calls one method
' per element group. Each group either pairs an element with its DTO through the inherited
' MapElementToDto and MapDtoToElement helpers, or uses CreateMap with ReverseMap to get both
' directions from one call. Form fields that hold a typed value rename it between the element's
' Value and the DTO's RawValue. Action parameter collections are copied item by item through the
' parameter map registered beside them.
Imports AutoMapper
Imports LorroZa.Services.Rules
Imports LorroZa.Web.UI.Canvas.Elements.Common
Imports LorroZa.Web.UI.Canvas.Elements.Forms
Imports LorroZa.Web.UI.Canvas.Elements.Charts
Imports LorroZa.Web.UI.Canvas.Elements.Process
Imports LorroZa.Web.UI.Canvas.Elements.Shapes
Imports LorroZa.Web.UI.Canvas.Elements.Views
Imports LorroZa.Services.Canvas.Common
Imports LorroZa.Services.Canvas.Views
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Services.Canvas.Process
Imports LorroZa.Services.Canvas.Charts

Namespace Elements
    ''' <summary>
    ''' Declares no fields of its own; all work happens in Configure and the group methods it calls.
    ''' </summary>
    Public Class ElementMapping
        Inherits Mapping

        ''' <summary>
        ''' Each group runs exactly once here, so a new element type needs its pairing added inside
        ''' one of these group methods to be registered at all.
        ''' </summary>
        Protected Overrides Sub Configure()
            MapGeneral()

            MapChart()

            MapAction()

            MapCommon()

            MapProcess()

            MapShapes()

            MapFormFields()

            MapViews()

        End Sub

        Private Sub MapGeneral()
            ' Maps the rules service's ScriptResponse to the local type of the same name; the
            ' qualified name on the source side tells the two apart, and ReverseMap adds the way
            ' back.
            Mapper.CreateMap(Of Services.Rules.ScriptResponse, ScriptResponse)().ReverseMap()

        End Sub

        Private Sub MapChart()
            ' Charts are paired with two one-way helper calls rather than ReverseMap, so each
            ' direction goes through the base helpers.
            MapElementToDto(Of Chart, ChartDTO)()
            MapDtoToElement(Of ChartDTO, Chart)()

            ' Nested descriptor types get their own two-way maps, which AutoMapper uses for any
            ' member of these types it meets while mapping.
            CreateMap(Of ValueFieldDTO, ValueField)().ReverseMap()
            CreateMap(Of LegendFieldDTO, LegendField)().ReverseMap()
            CreateMap(Of CategoryFieldDTO, CategoryField)().ReverseMap()


            ' UI query conditions and filters convert to the query service's DTOs, and back
            ' through ReverseMap.
            CreateMap(Of UI.Queries.ConditionUIO, Services.Queries.ConditionDTO)().ReverseMap()
            CreateMap(Of UI.Queries.FilterUIO, Services.Queries.FilterDTO)().ReverseMap()
        End Sub

        Private Sub MapAction()

            ' Actions and their parameters are two-way maps; the parameter map is what the
            ' collection after-maps below depend on.
            CreateMap(Of Action, Services.Canvas.ActionDTO)().ReverseMap()
            CreateMap(Of ActionParameter, Services.Canvas.ActionParameterDTO)().ReverseMap()

            CreateMap(Of ActionParameterCollection, Services.Canvas.ParameterCollection)().AfterMap(Sub(s, d) Mapper.Map(Of List(Of ActionParameter), List(Of Services.Canvas.ActionParameterDTO))(s, d))
            ' Mirrors the line above for loading, turning each ActionParameterDTO back into an
            ' ActionParameter inside the existing destination collection.
            CreateMap(Of Services.Canvas.ParameterCollection, ActionParameterCollection)().AfterMap(Sub(s, d) Mapper.Map(Of List(Of Services.Canvas.ActionParameterDTO), List(Of ActionParameter))(s, d))
        End Sub

        Private Sub MapShapes()
            MapDtoToElement(Of EllipseDTO, Ellipse)()
            MapElementToDto(Of Ellipse, EllipseDTO)()

            MapDtoToElement(Of RectangleDTO, Rectangle)()
            MapElementToDto(Of Rectangle, RectangleDTO)()

            MapDtoToElement(Of IsoscelesTriangleDTO, IsoscelesTriangle)()
            MapElementToDto(Of IsoscelesTriangle, IsoscelesTriangleDTO)()


            MapDtoToElement(Of RightTriangleDTO, RightTriangle)()
            MapElementToDto(Of RightTriangle, RightTriangleDTO)()


            MapDtoToElement(Of LineDTO, Line)()
            MapElementToDto(Of Line, LineDTO)()
        End Sub

        Private Sub MapFormFields()

            MapElementToDto(Of EntityNameField, EntityNameFieldDTO)()
            MapDtoToElement(Of EntityNameFieldDTO, EntityNameField)()

            MapElementToDto(Of EntityDescriptionField, EntityDescriptionFieldDTO)()
            MapDtoToElement(Of EntityDescriptionFieldDTO, EntityDescriptionField)()

            MapElementToDto(Of EntityProcessField, EntityProcessFieldDTO)()
            MapDtoToElement(Of EntityProcessFieldDTO, EntityProcessField)()

            MapElementToDto(Of BooleanField, BooleanFieldDTO)()
            MapDtoToElement(Of BooleanFieldDTO, BooleanField)()

            ' The element keeps the date in Value while the DTO names it RawValue, so ForMember
            ' copies Value into RawValue here and the next line copies RawValue back into Value; a
            ' DateField with a set Value arrives in DateFieldDTO.RawValue with that same value.
            MapElementToDto(Of DateField, DateFieldDTO)().ForMember(Function(m) m.RawValue, Sub(o) o.MapFrom(Function(m) m.Value))
            MapDtoToElement(Of DateFieldDTO, DateField)().ForMember(Function(m) m.Value, Sub(o) o.MapFrom(Function(m) m.RawValue))


            ' Decimal, Int32 and Int64 fields use the same Value to RawValue renaming as dates;
            ' fields without a ForMember rely on matching member names alone.
            MapElementToDto(Of DecimalField, DecimalFieldDTO)().ForMember(Function(m) m.RawValue, Sub(o) o.MapFrom(Function(m) m.Value))
            MapDtoToElement(Of DecimalFieldDTO, DecimalField)().ForMember(Function(m) m.Value, Sub(o) o.MapFrom(Function(m) m.RawValue))

            MapElementToDto(Of EntityField, EntityFieldDTO)()
            MapDtoToElement(Of EntityFieldDTO, EntityField)()

            MapElementToDto(Of Int32Field, Int32FieldDTO)().ForMember(Function(m) m.RawValue, Sub(o) o.MapFrom(Function(m) m.Value))
            MapDtoToElement(Of Int32FieldDTO, Int32Field)().ForMember(Function(m) m.Value, Sub(o) o.MapFrom(Function(m) m.RawValue))

            MapElementToDto(Of Int64Field, Int64FieldDTO)().ForMember(Function(m) m.RawValue, Sub(o) o.MapFrom(Function(m) m.Value))
            MapDtoToElement(Of Int64FieldDTO, Int64Field)().ForMember(Function(m) m.Value, Sub(o) o.MapFrom(Function(m) m.RawValue))

            MapElementToDto(Of MultiSelectField, MultiSelectFieldDTO)()
            MapDtoToElement(Of MultiSelectFieldDTO, MultiSelectField)()

            MapElementToDto(Of SingleSelectField, SingleSelectFieldDTO)()
            MapDtoToElement(Of SingleSelectFieldDTO, SingleSelectField)()

            MapElementToDto(Of StringField, StringFieldDTO)()
            MapDtoToElement(Of StringFieldDTO, StringField)()

            MapElementToDto(Of UserField, UserFieldDTO)()
            MapDtoToElement(Of UserFieldDTO, UserField)()

            MapElementToDto(Of EntityParentField, EntityParentFieldDTO)()
            MapDtoToElement(Of EntityParentFieldDTO, EntityParentField)()

            MapElementToDto(Of FormButton, FormButtonDTO)()
            MapDtoToElement(Of FormButtonDTO, FormButton)()


            ' Form scripts use a plain two-way CreateMap instead of the element helpers.
            CreateMap(Of FormScriptDTO, FormScript)().ReverseMap()

            MapElementToDto(Of TextField, TextFieldDTO)()
            MapDtoToElement(Of TextFieldDTO, TextField)()

            MapElementToDto(Of EntityIconField, EntityIconFieldDTO)()
            MapDtoToElement(Of EntityIconFieldDTO, EntityIconField)()

            MapElementToDto(Of BatchField, BatchFieldDTO)()
            MapDtoToElement(Of BatchFieldDTO, BatchField)()
        End Sub

        Private Sub MapCommon()
            MapDtoToElement(Of MarkupDTO, Markup)()
            MapElementToDto(Of Markup, MarkupDTO)()


            MapElementToDto(Of Common.Button, ButtonDTO)()
            MapDtoToElement(Of ButtonDTO, Common.Button)()

            MapElementToDto(Of Common.Image, ImageDTO)()
            MapDtoToElement(Of ImageDTO, Common.Image)()

            ' The server stores an image and an image button as one element, which it knows only
            ' as ImageDTO, so the button goes as ImageDTO and loads back as an Image.
            MapElementToDto(Of ImageButton, ImageDTO)()

            MapElementToDto(Of Hyperlink, HyperlinkDTO)()
            MapDtoToElement(Of HyperlinkDTO, Hyperlink)()

            MapDtoToElement(Of TextDTO, Common.Text)()
            MapElementToDto(Of Common.Text, TextDTO)()

            MapDtoToElement(Of ReportDTO, Common.Report)()
            MapElementToDto(Of Common.Report, ReportDTO)()

        End Sub

        Private Sub MapProcess()
            MapDtoToElement(Of ProcessViewDTO, ProcessView)()
            MapElementToDto(Of ProcessView, ProcessViewDTO)()

            MapDtoToElement(Of DecisionButtonDTO, DecisionButton)()
            MapElementToDto(Of DecisionButton, DecisionButtonDTO)()

            MapDtoToElement(Of ProcessDecisionsDTO, ProcessDecisions)()
            MapElementToDto(Of ProcessDecisions, ProcessDecisionsDTO)()

            MapDtoToElement(Of ProcessStateDTO, ProcessState)()
            MapElementToDto(Of ProcessState, ProcessStateDTO)()

            ' Process graph nodes of the key, stage, decision and status kinds convert both ways
            ' between their UIO objects and the service's node DTOs.
            CreateMap(Of KeyNodeUIO, KeyNodeDTO)().ReverseMap()
            CreateMap(Of StageNodeUIO, StageNodeDTO)().ReverseMap()
            CreateMap(Of DecisionNodeUIO, DecisionNodeDTO)().ReverseMap()
            CreateMap(Of StatusNodeUIO, StatusNodeDTO)().ReverseMap()

            CreateMap(Of UI.Queries.FilterUIO, Services.Queries.FilterDTO)().ReverseMap()
        End Sub

        Private Sub MapViews()

            ' Event history views use the element helpers in both directions.
            MapDtoToElement(Of EventHistoryViewDTO, EventHistoryView)()
            MapElementToDto(Of EventHistoryView, EventHistoryViewDTO)()

            ' The context filter is a plain two-way map, written here from the DTO side, so
            ' ReverseMap supplies the UIO to DTO direction.
            CreateMap(Of ContextFilterDTO, ContextFilterUIO)().ReverseMap()
        End Sub
    End Class
End Namespace
