' Base for local action factories, offering ActionFactory's keyword-less constructor with every
' sub-term and sub-action bound defaulting to 0.
Namespace Internals
    Public MustInherit Class LocalActionFactory

        Inherits ActionFactory

        Protected Sub New(Optional minSubTerms As Integer = 0, Optional maxSubTerms As Integer = 0, Optional minSubActions As Integer = 0, Optional maxSubActions As Integer = 0)
            MyBase.New(minSubTerms, maxSubTerms, minSubActions, maxSubActions)
        End Sub

    End Class

End Namespace
