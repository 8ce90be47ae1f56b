Imports Sydatra.Data.Entities
Imports LorroZa.Services.Explorer.Model
Imports LorroZa.Core.Queries

Namespace Explorer
''' <summary>
''' Represents the type of Explorer Form.
''' </summary>
Public Class FormType : Inherits PersistableBase(Of FormType, Integer)

    Private _customID, _name, _desc, _icon As String
    Private _Sequence As Integer
    Private _FormClassName As String
    Private _ViewURL, _ModelClassName As String

    ''' <summary>
    ''' Gets the Custom ID of this Form Type.
    ''' </summary>
    ''' <value>The Custom ID of this Form Type.</value>
    Public Overridable Property CustomID As String
        Get
            Return _customID
        End Get
        Protected Set(value As String)
            _customID = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Name of this Form Type.
    ''' </summary>
    ''' <value>The Name of this form type.</value>
    Public Overridable Property Name As String
        Get
            Return _name
        End Get
        Protected Set(value As String)
            _name = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Description of this Form Type.
    ''' </summary>
    ''' <value>The Description of this form type.</value>
    Public Overridable Property Description As String
        Get
            Return _desc
        End Get
        Protected Set(value As String)
            _desc = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the name of the Icon associated with this form type.
    ''' </summary>
    Public Overridable Property Icon As String
        Get
            Return _icon
        End Get
        Protected Set(value As String)
            _icon = value
        End Set
    End Property

    Protected Overridable Property Sequence As Integer
        Get
            Return Me._Sequence
        End Get
        Set(value As Integer)
            _Sequence = value
        End Set
    End Property

    ''' <summary>
    ''' The type name that GetFormType resolves; it decides which class CreateForm builds and which
    ''' type IsFormType accepts.
    ''' </summary>
    Protected Overridable Property FormClassName As String
        Get
            Return Me._FormClassName
        End Get
        Set(value As String)
            Me._FormClassName = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the URL of the client view that shows this type of form.
    ''' </summary>
    Public Overridable Property ViewURL As String
        Get
            Return Me._ViewURL
        End Get
        Protected Set(value As String)
            Me._ViewURL = value
        End Set
    End Property

    ''' <summary>
    ''' The assembly-qualified name of the explorer content class that GetModelType resolves.
    ''' </summary>
    Protected Overridable Property ModelClassName As String
        Get
            Return Me._ModelClassName
        End Get
        Set(value As String)
            Me._ModelClassName = value
        End Set
    End Property

    Protected Friend Overridable ReadOnly Property ViewCustomID As String
        Get
            ' e.g. CustomID "canvas" gives "sys$form.canvas". ViewForm uses this as the custom ID
            ' of the system view it creates, and it is also the built-in view ID.
            Return String.Format("sys$form.{0}", Me.CustomID)
        End Get
    End Property

    ' hide constructor
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Creates a new Explorer Form from this Form Type.
    ''' </summary>
    ''' <returns>A new Explorer Form.</returns>
    Public Overridable Function CreateForm() As Form
        ' Looks for the constructor taking one FormType, public or not, since the form
        ' constructors are Friend. Throws if the class name does not resolve or has no such
        ' constructor. The form is persisted before it is returned, whereas CanvasForm.Create and
        ' TabbedForm.Create return unsaved forms.
        Dim f As Form = DirectCast(GetFormType.GetConstructor(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic, Nothing, {GetType(FormType)}, Nothing).Invoke({Me}), Form)
        f.Persist()
        Return f
    End Function

    ''' <summary>
    ''' Returns the data type behind this Form Type.
    ''' </summary>
    ''' <returns>The data type behind this Form Type.</returns>
    Public Overridable Function GetFormType() As Type
        ' Type.GetType with a name that is not assembly-qualified searches only the calling
        ' assembly and mscorlib, and returns Nothing when not found.
        Return Type.GetType(Me.FormClassName)
    End Function

    ''' <summary>
    ''' Returns the explorer content class that shows this Form Type, or Nothing when none is set
    ''' or its name does not resolve.
    ''' </summary>
    Public Overridable Function GetModelType() As Type
        If String.IsNullOrEmpty(Me.ModelClassName) Then Return Nothing
        Return Type.GetType(Me.ModelClassName)
    End Function

    ''' <inheritdoc cref="IsFormType(Type)"/>
    Public Overridable Function IsFormType(Of T As Form)() As Boolean
        Return Me.IsFormType(GetType(T))
    End Function

    ''' <summary>
    ''' Returns a value indicating whether this Form Type's data type is the
    ''' same specified.
    ''' </summary>
    ''' <param name="type">The type to evaluate.</param>
    ''' <returns>true if and only if the data types are the same; otherwise,
    ''' false.</returns>
    Public Overridable Function IsFormType(type As Type) As Boolean
        ' Throws NullReferenceException, rather than returning false, when the class name does not
        ' resolve. Derived types do not count as a match.
        Return Me.GetFormType.Equals(type)
    End Function

    ''' <summary>
    ''' Lists the Explorer Form Types.
    ''' </summary>
    ''' <returns>A collection of Explorer Form Types.</returns>
    Public Shared Function List() As IList(Of FormType)
        Return GetQuery("FormType.List").List(Of FormType)()
    End Function

    ''' <summary>
    ''' Loads a Form Type by its Custom Identifier.
    ''' </summary>
    ''' <param name="customId">The identifier of the Form Type to load.</param>
    ''' <returns>The Form Type that matches the identifier specified; otherwise,
    ''' Nothing.</returns>
    Public Overloads Shared Function Load(customId As String) As FormType
        Return CustomX.Load(Of FormType)(customId)
    End Function

End Class
End Namespace
