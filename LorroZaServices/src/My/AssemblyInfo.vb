Imports LorroZa.Services.Canvas
Imports Sydatra.Services

' The server lists the element and form DTO subtypes from the assemblies that carry these markers
' (CanvasService and ExplorerModelService InitService); this part holds no server services.
<Assembly: ServiceAssembly()>
<Assembly: CanvasServiceAssembly()>
