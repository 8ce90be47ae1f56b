Imports LorroZa.Services.Canvas
Imports AutoMapper
Imports LorroZa.Services

Public Class CanvasMapping
    Inherits Mapping

    ''' <summary>
    ''' IncludeBase makes the Document and Element maps reuse the Component maps, so the ID
    ''' conversion below also applies to every document and element.
    ''' </summary>
    Protected Overrides Sub Configure()

        'Component: the base maps that the documents and elements include, and their parts
        CreateMap(Of Component, ComponentDTO).
            ForMember(Function(m) m.ID, Sub(o) o.MapFrom(Function(m) If(String.IsNullOrEmpty(m.ComponentID), Guid.Empty, Guid.Parse(m.ComponentID))))
        ' The forward map turns a null or empty ComponentID into Guid.Empty and parses any other
        ' value with Guid.Parse, which throws on text that is not a GUID. This reverse map always
        ' writes the GUID as text, so an ID that started empty comes back as text rather than
        ' empty.
        CreateMap(Of ComponentDTO, Component).
            ForMember(Function(m) m.ComponentID, Sub(o) o.MapFrom(Function(m) m.ID.ToString))
        ' ReverseMap builds both directions, matching members by name only.
        CreateMap(Of DynamicProperty, DynamicPropertyDTO).ReverseMap()
        CreateMap(Of CanvasVariable, CanvasVariableDTO).ReverseMap()
        CreateMap(Of ElementError, ElementErrorDTO).ReverseMap()
        CreateMap(Of DocumentScript, DocumentScriptDTO).ReverseMap()

        'Document
        CreateMap(Of Document, DocumentDTO).
            IncludeBase(Of Component, ComponentDTO).
            ForMember(Function(m) m.Type, Sub(o) o.MapFrom(Function(m) m.CanvasType)).
            AfterMap(Of MapToAttributes(Of Document, DocumentDTO))()

        ' The type member has a different name on each side, so it is mapped by hand in both
        ' directions; the AfterMap step runs once member mapping is done.
        CreateMap(Of DocumentDTO, Document).
            IncludeBase(Of ComponentDTO, Component).
            ForMember(Function(m) m.CanvasType, Sub(o) o.MapFrom(Function(m) m.Type)).
            AfterMap(Of MapFromAttributes(Of DocumentDTO, Document))()

        'Save response: what the service answers to a saved design
        CreateMap(Of LorroZa.Services.Canvas.SaveResponse, SaveResponse)()

        'Element
        CreateMap(Of Element, ElementDTO).
            IncludeBase(Of Component, ComponentDTO).
            AfterMap(Of MapToAttributes(Of Element, ElementDTO))()

        ' Elements have no renamed members, so only the base map and the attribute step are
        ' needed.
        CreateMap(Of ElementDTO, Element).
            IncludeBase(Of ComponentDTO, Component).
            AfterMap(Of MapFromAttributes(Of ElementDTO, Element))()

    End Sub
End Class
