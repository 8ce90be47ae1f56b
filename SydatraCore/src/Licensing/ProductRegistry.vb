Imports System.Reflection
Imports Sydatra.Core.Extensions.AssemblyExtensions
Imports Sydatra.Logging

Namespace Licensing

    ''' <summary>
    ''' The licensed products of the program: one instance of each concrete <see cref="Product"/>
    ''' in the assemblies marked with <see cref="LicenseAssemblyAttribute"/>, ordered by their
    ''' Order, then by type name.
    ''' </summary>
    Public NotInheritable Class ProductRegistry

        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of ProductRegistry)()
        Private Shared ReadOnly Products As List(Of Product)

        Shared Sub New()
            Dim pool As New List(Of Product)()
            For Each assem As Assembly In LicenseAssemblyAttribute.GetAssemblies()
                For Each t As Type In assem.GetTypes(Of Product)()
                    ' Each product needs a parameterless constructor, which may be non-public.
                    pool.Add(DirectCast(Activator.CreateInstance(t, True), Product))
                    If Log.IsDebugEnabled Then Log.DebugFormat("Registered {0}.", t.FullName)
                Next t
            Next assem
            Products = pool.OrderBy(Function(p As Product) p.Order).ThenBy(Function(p As Product) p.GetType().FullName).ToList()
        End Sub

        Private Sub New()
        End Sub

        Public Shared Function GetProducts() As IEnumerable(Of Product)
            Return Products.AsReadOnly()
        End Function

        ''' <summary>
        ''' Gets the registered product with the ID, or Nothing.
        ''' </summary>
        Public Shared Function GetProduct(productID As Guid) As Product
            Return Products.FirstOrDefault(Function(p As Product) p.ID = productID)
        End Function

        Public Shared Function Contains(productID As Guid) As Boolean
            Return GetProduct(productID) IsNot Nothing
        End Function

        ''' <summary>
        ''' Gets the licence applied to the product with the ID. Without one, returns Nothing,
        ''' or throws a <see cref="LicenseException"/> when <paramref name="required"/> is True.
        ''' </summary>
        Public Shared Function GetLicense(productID As Guid, required As Boolean) As License
            Dim lic As License = GetProduct(productID)?.License
            If lic Is Nothing AndAlso required Then Throw New LicenseException("License not found.")
            Return lic
        End Function

    End Class

End Namespace
