#Region "Imports"

Imports Sydatra.Core.Extensions
Imports Sydatra.Data.Audit

#End Region

Namespace Entities
	''' <summary>
	''' Represents the base implementation for a <see cref="AuditInfoBase(Of T, IDT)" /> data entity 
	''' that is uniquely identified by its name within the project.
	''' </summary>
	''' <typeparam name="T">
	''' The concrete type for this class. Used to ensure that subclasses are of the same type.
	''' </typeparam>
	''' <typeparam name="IDT">The identifier type.</typeparam>
	Public MustInherit Class ElementBase(Of T As AuditInfoBase(Of T, IDT), IDT)
		Inherits AuditInfoBase(Of T, IDT)

#Region "Properties"
		Private _name As String
		''' <summary>
		''' Gets or sets the name of the entity.
		''' </summary>
		''' <value>The entity name.</value>
		<Auditable( "name" )>
		Public Overridable Property Name() As String
			Get
				' Normalised on both get and set, so a value placed in _name by any other route
				' still comes out normalised.
				Return _name.TrimOrNull
			End Get
			Set( value As String )
				_name = value.TrimOrNull()
			End Set
		End Property

		Private _desc As String
		''' <summary>
		''' Gets or sets the description of the entity.
		''' </summary>
		''' <value>The entity description.</value>
		<Auditable( "desc" )>
		Public Overridable Property Description() As String
			Get
				' Like Name, normalised on both get and set.
				Return _desc.TrimOrNull
			End Get
			Set( value As String )
				_desc = value.TrimOrNull()
			End Set
		End Property

#End Region

#Region "Constructors"
		''' <summary>
		''' Initializes a new instance of the <see cref="ElementBase(Of T, IDT)" /> class.
		''' <para>Used by persistence service only.</para>
		''' </summary>
		Protected Sub New()
		End Sub

		''' <summary>
		''' Initializes a new instance of the <see cref="ElementBase(Of T, IDT)" /> class.
		''' </summary>
		''' <param name="name">The entity name.</param>
		''' <param name="desc">The entity description.</param>
		''' <exception cref="ArgumentNullException"><paramref name="name" /> is <see langword="null"/>.</exception>
		Protected Sub New( name As String, Optional desc As String = Nothing )
			' Only Nothing is rejected here. The check runs before TrimOrNull is applied by the
			' setter.
			If name Is Nothing Then Throw New ArgumentNullException( NameOf( name ) )

			Me.Name = name
			Me.Description = desc
		End Sub
#End Region

#Region "Methods"
		''' <summary>
		''' Returns a string that represents the current object.
		''' </summary>
		''' <returns>A string that represents the current object.</returns>
		Public Overrides Function ToString() As String
			' A transient entity has no Id to show yet.
			If IsTransient() Then
				Return $"{Me.GetType().Name} '{Name}' [transient]"
			End If

			Return $"{Me.GetType().Name} '{Name}' [{Id}]"
		End Function
#End Region
	End Class
End Namespace
