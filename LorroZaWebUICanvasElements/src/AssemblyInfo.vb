' The designer's toolbox lists the ToolBoxItem types of the assemblies that carry this marker (ToolBox).
<Assembly: CanvasElementAssembly>
