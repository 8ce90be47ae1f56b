Namespace Audit
    ''' <summary>
    ''' Represents an attribute that marks a class or property as auditable.
    ''' </summary>
    <AttributeUsage( AttributeTargets.Class Or AttributeTargets.Property,
                     AllowMultiple:=False )>
    Public NotInheritable Class AuditableAttribute
        Inherits Attribute
#Region "Constructor"
        ''' <summary>
        ''' Initializes a new instance of the <see cref="AuditableAttribute"/> class using 
        ''' default values.
        ''' </summary>
        ''' <remarks>
        ''' The default name is based on the type of the object or property to which this 
        ''' attribute is applied.
        ''' </remarks>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AuditableAttribute"/> class with a 
        ''' custom name.
        ''' </summary>
        ''' <param name="name">
        ''' The name of the column in the audit table.
        ''' </param>
        Public Sub New( name As String )
            ' Name stays Nothing with the other constructors; AuditEngine then uses "Audit" plus
            ' the type name for a class, or the property name for a property.
            Me.Name = name
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AuditableAttribute"/> class using 
        ''' default values.
        ''' </summary>
        ''' <param name="isComponent">
        ''' Whether or not a component type (i.e. embedded object, list, dictionary) should be 
        ''' recursively audited.
        ''' </param>
        ''' <remarks>
        ''' The default name is based on the type of the object or property to which this 
        ''' attribute is applied.
        ''' </remarks>
        Public Sub New( isComponent As Boolean )
            ' A component value is not sent as one parameter. Its own Auditable properties are
            ' added to the same command, and a Nothing value adds none.
            Me.IsComponent = isComponent
        End Sub

#End Region

#Region "Properties"
        ''' <summary>
        ''' Gets the name of the column in the audit table.
        ''' </summary>
        ''' <value>The name of the column in the audit table.</value>
        Public ReadOnly Property Name() As String

        ''' <summary>
        ''' Gets whether or not to recursively audit a 'Component' type (i.e. embedded object, 
        ''' list, dictionary).
        ''' </summary>
        ''' <value>
        ''' <c>true</c> if a component should be recursively audited; <c>false</c> otherwise.
        ''' </value>
        Public ReadOnly Property IsComponent() As Boolean = False
#End Region
    End Class
End Namespace
