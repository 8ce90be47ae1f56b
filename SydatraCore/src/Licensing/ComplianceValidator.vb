' Base class for license checks. The shared constructor runs once, before the class is first used.
' It scans every license assembly, creates each type returned by GetTypes(Of ComplianceValidator),
' and sorts the instances by Order and then by full type name. Validate runs them in that order
' against one license. The first Assert that throws ends the run.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.Serialization
Imports Sydatra.Core.Extensions.AssemblyExtensions
Imports Sydatra.Logging

Namespace Licensing

    ''' <summary>
    ''' Base class for <see cref="License"/> validation.
    ''' A custom validator implementation could run on open
    ''' source projects.
    ''' </summary>
    Public MustInherit Class ComplianceValidator

#Region " private members "

        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of ComplianceValidator)()
        ''' <summary>
        ''' Assigned only in the shared constructor and never changed afterwards.
        ''' </summary>
        Private Shared ReadOnly Validators As List(Of ComplianceValidator)
        ''' <summary>
        ''' Lower values run first. Ties are broken by full type name, which keeps the run order the
        ''' same from one run to the next.
        ''' </summary>
        Private ReadOnly Order As Integer

#End Region

#Region " class constructor "

        Shared Sub New()
            Dim debug As Boolean = Log.IsDebugEnabled
            Dim pool As New List(Of ComplianceValidator)()
            For Each assem As Assembly In LicenseAssemblyAttribute.GetAssemblies()
                If debug Then Log.DebugFormat("Scanning {0} ...", assem.GetName().Name)
                For Each t As Type In assem.GetTypes(Of ComplianceValidator)()
                    ' Passing True allows non-public parameterless constructors. A type without
                    ' such a constructor makes the type initializer fail, and that failure
                    ' surfaces on the first use of the class.
                    Dim v As ComplianceValidator = DirectCast(Activator.CreateInstance(t, True), ComplianceValidator)
                    pool.Add(v)
                    If debug Then Log.DebugFormat("Registered {0}.", t.FullName)
                Next t
            Next assem
            Validators = New List(Of ComplianceValidator)(pool.OrderBy(Function(cv As ComplianceValidator) cv.Order).ThenBy(Function(cv As ComplianceValidator) cv.GetType().FullName))
        End Sub

#End Region

#Region " constructors "

        Protected Sub New(Optional ByVal order As Integer = 0)
            Me.Order = order
        End Sub

#End Region

#Region " public methods "

        ''' <summary>
        ''' Execute the compliance validators against the specified
        ''' <see cref="License"/>. Any compliance violation will throw
        ''' a <see cref="SerializationException"/>.
        ''' </summary>
        Public Shared Sub Validate([lic] As License)
            ' The debug flag is read once so that every log call in the loop uses the same
            ' setting.
            Dim debug As Boolean = Log.IsDebugEnabled
            If debug Then Log.DebugFormat("Validating {0} ...", lic.Product.Name)
            For Each cv As ComplianceValidator In Validators
                If debug Then Log.DebugFormat("Validating {0} ...", cv.GetType().FullName)
                ' An exception from Assert propagates out of the loop, so later validators do not
                ' run.
                cv.Assert([lic])
            Next cv
        End Sub

        ''' <summary>
        ''' Assert the specified <see cref="License"/> instance.
        ''' </summary>
        Protected MustOverride Sub Assert([lic] As License)

#End Region

    End Class

End Namespace
