' The part's elements (ReportElement) are registered with the canvas document's serializer (Element.RegisterKnownTypes).
<Assembly: LorroZa.Core.Canvas.CanvasElementAssembly>
