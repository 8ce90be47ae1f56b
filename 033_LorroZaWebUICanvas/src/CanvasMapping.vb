Imports LorroZa.Services.Canvas
Imports AutoMapper
Imports LorroZa.Services

Public Class CanvasMapping
    Inherits Mapping

    Protected Overrides Sub Configure()

        'Document
        CreateMap(Of Document, DocumentDTO).
            IncludeBase(Of Component, ComponentDTO).
            ForMember(Function(m) m.Parent, Sub(o) o.Ignore()).
            ForMember(Function(m) m.Type, Sub(o) o.MapFrom(Function(m) m.CanvasType)).
            AfterMap(Of MapToAttributes(Of Document, DocumentDTO))()

        ' Script, DynamicHash and SessionId are not taken from the DTO, so a mapped document
        ' keeps Nothing for them until they are set separately.
        CreateMap(Of DocumentDTO, Document).
            IncludeBase(Of ComponentDTO, Component).
            ForMember(Function(m) m.Script, Sub(o) o.Ignore()).
            ForMember(Function(m) m.DynamicHash, Sub(o) o.Ignore()).
            ForMember(Function(m) m.SessionId, Sub(o) o.Ignore()).
            ForMember(Function(m) m.CanvasType, Sub(o) o.MapFrom(Function(m) m.Type)).
            AfterMap(Of MapFromAttributes(Of DocumentDTO, Document))()

        'Element
        CreateMap(Of Element, ElementDTO).
            IncludeBase(Of Component, ComponentDTO).
            ForMember(Function(m) m.Parent, Sub(o) o.Ignore()).
            AfterMap(Of MapToAttributes(Of Element, ElementDTO))()

        ' DesignDocument, DynamicHash and ElementType are left unmapped here and keep their
        ' default values on the new Element.
        CreateMap(Of ElementDTO, Element).
            IncludeBase(Of ComponentDTO, Component).
            ForMember(Function(m) m.DesignDocument, Sub(o) o.Ignore()).
            ForMember(Function(m) m.DynamicHash, Sub(o) o.Ignore()).
            ForMember(Function(m) m.ElementType, Sub(o) o.Ignore()).
            AfterMap(Of MapFromAttributes(Of ElementDTO, Element))()

    End Sub
End Class
