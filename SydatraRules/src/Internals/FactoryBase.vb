Namespace Internals

    ''' <summary>
    ''' Base implementation for action and term factories
    ''' </summary>
    Public MustInherit Class FactoryBase

        ''' <summary>
        ''' Backing fields let each property keep a narrower setter than its getter.
        ''' </summary>
        Private _isLocal As Boolean
        Private _isOverride As Boolean
        Private _isRestricted As Boolean
        Private _onlyLocalTerms As Boolean

        ''' <summary>
        ''' Gets the syntax keyword
        ''' </summary>
        Public ReadOnly Property Keyword As String

        ''' <summary>
        ''' Gets the syntax aliases
        ''' </summary>
        Public ReadOnly Property Aliases As String()

        ''' <summary>
        ''' Gets the required number of subordinate terms
        ''' </summary>
        Public ReadOnly Property MinSubTerms As Integer

        ''' <summary>
        ''' Gets the maximum number of subordinate terms
        ''' </summary>
        Public ReadOnly Property MaxSubTerms As Integer

        ''' <summary>
        ''' Determines if an instance is a scoped action definition
        ''' </summary>
        Friend Property IsLocal As Boolean
            Get
                Return _isLocal
            End Get
            Private Set(ByVal value As Boolean)
                _isLocal = value
            End Set
        End Property

        ''' <summary>
        ''' Determines if an instance overrides its base implementation
        ''' </summary>
        Protected Friend Property IsOverride As Boolean
            Get
                Return _isOverride
            End Get
            Protected Set(ByVal value As Boolean)
                _isOverride = value
            End Set
        End Property

        ''' <summary>
        ''' Determines if access to the feature is restricted, where restricted features
        ''' can only be called within a documented global host action
        ''' </summary>
        Public Property IsRestricted As Boolean
            Get
                Return _isRestricted
            End Get
            Protected Set(ByVal value As Boolean)
                _isRestricted = value
            End Set
        End Property

        ''' <summary>
        ''' Determines if an instance supports only scoped syntax definitions
        ''' </summary>
        Protected Friend Property OnlyLocalTerms As Boolean
            Get
                Return _onlyLocalTerms
            End Get
            Protected Set(ByVal value As Boolean)
                _onlyLocalTerms = value
            End Set
        End Property

        ''' <summary>
        ''' Gets the type that declares the factory class
        ''' </summary>
        Friend ReadOnly Property DeclaringType As Type
            Get
                ' Uses the runtime type, so this is the enclosing class of a nested factory, e.g.
                ' LocalProxy for LocalProxy.Factory, and Nothing for a top-level factory.
                Return [GetType].DeclaringType()
            End Get
        End Property

        ''' <summary>
        '''  The dictionary of local action terms definitions
        ''' </summary>
        Private ReadOnly LocalTerms As New Dictionary(Of String, Internals.LocalTerm)

        ''' <summary>
        ''' Creates a new local instance
        ''' </summary>
        Protected Sub New(ByVal minSubTerms As Integer, ByVal maxSubTerms As Integer)
            ' The only constructor that sets IsLocal; local factories have no keyword or aliases.
            Me.MinSubTerms = minSubTerms
            Me.MaxSubTerms = maxSubTerms
            ' The setter is private, so IsLocal is fixed at construction.
            Me.IsLocal = True
        End Sub

        ''' <summary>
        ''' Creates a new instance of a global factory
        ''' </summary>
        Protected Sub New(ByVal keyword As String, ByVal minSubTerms As Integer, ByVal maxSubTerms As Integer)
            ' Global factory without aliases: Aliases stays Nothing, not an empty array.
            Me.Keyword = keyword
            Me.MinSubTerms = minSubTerms
            Me.MaxSubTerms = maxSubTerms
        End Sub

        ''' <summary>
        ''' Creates a new instance of a global factory
        ''' </summary>
        Protected Sub New(ByVal keyword As String, ByVal aliases() As String, ByVal minSubTerms As Integer, ByVal maxSubTerms As Integer)
            Me.Keyword = keyword
            Me.Aliases = aliases
            Me.MinSubTerms = minSubTerms
            Me.MaxSubTerms = maxSubTerms
        End Sub

        ''' <summary>
        ''' Finds a local term definition belonging to the calling instance
        ''' </summary>
        Friend Function IsLocalTerm(ByVal keyword As String, Optional ByRef def As Internals.LocalTerm = Nothing) As Boolean
            ' Case-sensitive dictionary lookup; def is set to Nothing when the keyword is not
            ' registered.
            Return Me.LocalTerms.TryGetValue(keyword, def)
        End Function

        ''' <summary>
        ''' Registers a sub-term belonging to the calling instance, which can be directly
        ''' resolved to a value.
        ''' </summary>
        ''' <param name="keyword">The term ID</param>
        ''' <param name="factory">The custom term factory that will produce a <see cref="Term" /> instance
        ''' when called by the parent (i.e. <c>Me</c>)</param>
        Protected Sub RegisterLocalTerm(ByVal keyword As String, Optional ByVal factory As TermFactory = Nothing)
            ' The default range covers every sub-term position, e.g. MaxSubTerms 3 gives indexes 0
            ' to 2. Omitting the factory makes the term resolve to its first sub-term.
            Me.RegisterLocalTerm(keyword, 0, Me.MaxSubTerms - 1, factory)
        End Sub

        ''' <summary>
        ''' Registers a series of sub-terms belonging to the calling instance, which can be directly
        ''' resolved to a value.
        ''' </summary>
        ''' <param name="keyword">The term ID</param>
        ''' <param name="minIndex">The lower bound index for which <c>keyword</c> is valid</param>
        ''' <param name="maxIndex">The upper bound index for which <c>keyword</c> is valid</param>
        ''' <param name="factory">The custom term factory that will produce a <see cref="Term" /> instance
        ''' when called by the parent (i.e. <c>Me</c>)</param>
        Protected Sub RegisterLocalTerm(ByVal keyword As String, ByVal minIndex As Integer, ByVal maxIndex As Integer, Optional ByVal factory As TermFactory = Nothing)
            ' Dictionary.Add throws ArgumentException on a duplicate keyword, so each keyword can
            ' be registered once per factory, whether as a local or a string term.
            Me.LocalTerms.Add(keyword, New Internals.LocalTerm(minIndex, maxIndex, factory))
        End Sub

        ''' <summary>
        ''' Registers a sub-term whose value should be handled as a <see cref="String" /> type,
        ''' belonging to the calling instance.
        ''' </summary>
        ''' <param name="keyword">The term ID</param>
        Protected Sub RegisterStringTerm(ByVal keyword As String)
            ' Same default range as RegisterLocalTerm: indexes 0 to MaxSubTerms - 1.
            Me.RegisterStringTerm(keyword, 0, Me.MaxSubTerms - 1)
        End Sub

        ''' <summary>
        ''' Registers a series of sub-terms whose value should be handled as a <see cref="String" />
        ''' type, belonging to the calling instance.
        ''' </summary>
        ''' <param name="keyword">The term ID</param>
        ''' <param name="minIndex">The lower bound index for which <c>keyword</c> is valid</param>
        ''' <param name="maxIndex">The upper bound index for which <c>keyword</c> is valid</param>
        Protected Sub RegisterStringTerm(ByVal keyword As String, ByVal minIndex As Integer, ByVal maxIndex As Integer)
            ' With no factory given, LocalTerm produces formatted text from the sub-term's node.
            Me.LocalTerms.Add(keyword, New Internals.LocalTerm(minIndex, maxIndex))
        End Sub

    End Class
End Namespace
