Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.Serialization
Imports System.Security.Permissions

''' <summary>
''' Serializable is not inherited, so each derived exception needs its own attribute and an
''' (info, context) constructor to survive serialization.
''' </summary>
<Serializable, SuppressMessage("Microsoft.Design", "CA1032:ImplementStandardExceptionConstructors")>
Public MustInherit Class CoreException
    Inherits Exception

#Region "  Constructors  "
    ''' <overloads>Creates a new CoreException exception.</overloads>
    ''' <summary>Creates a new CoreException exception with the default message.</summary>
    <SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")>
    Protected Sub New()
        MyBase.New()
    End Sub
    ''' <summary>Creates a new CoreException exception with a specific message.</summary>
    Protected Sub New(message As String)
        MyBase.New(message)
    End Sub
    ''' <summary>Creates a CoreException exception with a specific message.</summary>
    <SuppressMessage("Microsoft.Design", "CA1000:DoNotDeclareStaticMembersOnGenericTypes")>
    Protected Sub New(format As String, ParamArray args() As Object)
        ' String.Format throws if format is Nothing or refers to more args than given. For
        ' example, "{0} of {1}" with 3 and 7 gives "3 of 7".
        MyBase.New(String.Format(format, args))
    End Sub
    ''' <summary>Creates a CoreException exception with a specific message and an inner (nested) exception.</summary>
    Protected Sub New(innerEx As Exception, message As String)
        ' The inner exception comes first, the reverse of the base order. This keeps a
        ' (message, exception) call from matching the (format, args) overload instead.
        MyBase.New(message, innerEx)
    End Sub
    ''' <summary>Creates a CoreException exception with a specific message and an inner (nested) exception.</summary>
    <SuppressMessage("Microsoft.Design", "CA1000:DoNotDeclareStaticMembersOnGenericTypes")>
    Protected Sub New(innerEx As Exception, format As String, ParamArray args() As Object)
        MyBase.New(String.Format(format, args), innerEx)
    End Sub
    ''' <summary>Creates a new CoreException exception for a specific serialization purpose.</summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
#End Region

End Class
