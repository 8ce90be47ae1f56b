' Declares two event argument types. Each wraps existing engine event arguments and adds one
' read-only payload: editor details or a feature. Each passes the original arguments to the base
' constructor.
Namespace Modules
    Public Class EditorEventArgs
        Inherits FeatureSetEngineEventArgs

        Private _editorInfo As EditorDetails

        ''' <summary>
        ''' Nothing is checked here, so a Nothing editorInfo is stored and later returned by
        ''' EditorInfo.
        ''' </summary>
        Public Sub New(args As FeatureSetEngineEventArgs, editorInfo As EditorDetails)
            MyBase.New(args)
            _editorInfo = editorInfo
        End Sub

        Public ReadOnly Property EditorInfo As EditorDetails
            Get
                Return _editorInfo
            End Get
        End Property
    End Class

    Public Class FeatureEventArgs
        Inherits FeatureSetEngineEventArgs

        Private _feature As IFeature

        Public Sub New(args As FeatureSetEngineEventArgs, feature As IFeature)
            MyBase.New(args)
            _feature = feature
        End Sub

        Public ReadOnly Property Feature As IFeature
            Get
                Return _feature
            End Get
        End Property
    End Class

End Namespace
