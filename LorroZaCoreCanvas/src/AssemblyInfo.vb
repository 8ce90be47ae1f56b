' The part's elements are registered with the canvas document's serializer (Element.RegisterKnownTypes).
<Assembly: CanvasElementAssembly>
