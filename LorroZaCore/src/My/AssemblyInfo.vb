' The core's classes are mapped by its NHibernate mappings, its canvas elements are serialized with the
' documents, and its licence validators are found by the licence checks.
<Assembly: Sydatra.Data.MappingAssembly>
<Assembly: LorroZa.Core.Canvas.CanvasElementAssembly>
<Assembly: Sydatra.Core.Licensing.LicenseAssembly>
