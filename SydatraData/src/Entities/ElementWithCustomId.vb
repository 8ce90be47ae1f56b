#Region "Imports"

Imports Sydatra.Core.Extensions
Imports Sydatra.Data.Audit

#End Region

Namespace Entities
    ''' <summary>
    ''' Represents the base implementation for a <see cref="ElementBase(Of T, IDT)" /> data entity 
    ''' that is uniquely identified by its name within the project and some custom ID value.
    ''' </summary>
    ''' <typeparam name="T">
    ''' The concrete type for this class. Used to ensure that subclasses are of the same type.
    ''' </typeparam>
    ''' <typeparam name="IDT">The identifier type.</typeparam>
    Public MustInherit Class ElementWithCustomId(Of T As ElementBase(Of T, IDT), IDT)
        Inherits ElementBase(Of T, IDT)

#Region "Properties"
        ''' <summary>
        ''' A blank or whitespace custom ID is stored and returned as Nothing.
        ''' </summary>
        Private _customId As String
        ''' <summary>
        ''' Gets the custom ID.
        ''' </summary>
        ''' <value>The custom ID.</value>
        <Auditable>
        Public Overridable Property CustomId() As String
            Get
                If String.IsNullOrWhiteSpace( _customId ) Then
                    Return Nothing
                Else
                    Return _customId
                End If
            End Get
            Protected Set( value As String )
                If String.IsNullOrWhiteSpace( value ) Then
                    _customId = Nothing
                Else
                    _customId = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Indicates whether or not this object is assigned a unique custom ID.
        ''' </summary>
        ''' <remarks>When set to <see langword="true"/>, calling <see cref="SetCustomId"/> with a <see langword="null"/> ID will throw an exception.</remarks>
        ''' <value>
        ''' <see langword="true"/> if a custom ID is required; otherwise, <see langword="false"/>.
        ''' </value>
        Public Overridable ReadOnly Property IsCustomIdRequired() As Boolean
            Get
                ' Subclasses override this to return True, which makes SetCustomId reject a
                ' Nothing ID.
                Return False
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Initializes a new instance of the <see cref="ElementWithCustomId(Of T, IDT)" /> class.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="ElementWithCustomId(Of T, IDT)" /> class.
        ''' </summary>
        ''' <param name="name">The entity name.</param>
        ''' <param name="desc">The entity description.</param>
        Protected Sub New( name As String, Optional desc As String = Nothing )
            MyBase.New( name, desc )
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' Checks if there is an object with the specified custom ID.
        ''' </summary>
        ''' <param name="customId">The custom ID.</param>
        ''' <returns>
        ''' <c>true</c> if an object with the provided ID exists; <c>false</c> otherwise.
        ''' </returns>
        Public Overloads Shared Function Exists( customId As String ) As Boolean
            ' The lookup is delegated to CustomX for the concrete type T.
            Return CustomX.Exists( Of T )( customId )
        End Function

        ''' <summary>
        ''' Loads an object with the specified ID.
        ''' </summary>
        ''' <param name="customId">The custom ID.</param>
        ''' <returns>The object with the provided ID or <c>null</c> if not found.</returns>
        Public Overloads Shared Function Load( customId As String ) As T
            Return CustomX.Load( Of T )( customId )
        End Function

        ''' <summary>
        ''' Sets the custom ID for this object.
        ''' </summary>
        ''' <param name="customID">The new custom ID (Can be <see langword="null" />).</param>
        ''' <param name="safe">If <see langword="true" />, no exception will be thrown when a new custom ID is invalid or not unique.</param>
        ''' <returns>
        ''' <see langword="true"/> if the custom ID was successfully set;
        ''' <see langword="false"/> if <paramref name="safe"/> was <see langword="true"/> and
        ''' the custom ID was invalid or not unique.
        ''' </returns>
        ''' <exception cref="ArgumentException">
        ''' <para>An existing object already has the new <paramref name="customID"/>.</para>
        ''' </exception>
        Public Overridable Function SetCustomId( customID As String, Optional safe As Boolean = False ) As Boolean
            ' Normalised first, so an ID that is only whitespace counts as no ID.
            customID = customID.TrimOrNull()
            ' A Nothing ID clears the current one unless a custom ID is required.
            If customID Is Nothing Then
                If IsCustomIdRequired Then
                    If safe Then
                        Return False
                    Else
                        Throw New ArgumentException( "A valid Custom ID is required!" )
                    End If
                End If
            ElseIf customID.Equals( Me.CustomId, StringComparison.OrdinalIgnoreCase ) = False Then
                ' Uniqueness is checked only when the new ID differs from the current one,
                ' ignoring case. Changing only the casing, for example "ab1" to "AB1", skips the
                ' lookup and stores the new casing.
                If Exists( customID ) Then
                    If safe Then
                        Return False
                    Else
                        Throw New ArgumentException( "A unique Custom ID is required!" )
                    End If
                End If
            End If

            ' Reached when clearing an optional ID, keeping the same ID, or setting a unique new
            ' one.
            Me.CustomId = customID

            ' False is returned only from the safe branches above.
            Return True
        End Function
#End Region
    End Class
End Namespace
