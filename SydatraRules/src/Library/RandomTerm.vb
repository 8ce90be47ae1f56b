' Draws a random whole number from an inclusive range. Each bound comes from a term evaluated on
' every call, or else from a fixed value read from the node, which defaults to 0 and
' Integer.MaxValue. All instances share one System.Random, and a shared lock guards it.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Returns a random whole number between the minimum and maximum, both included.
	''' </summary>
	Friend NotInheritable Class RandomTerm

        Inherits DecimalTerm

        Private ReadOnly Min As Integer
        Private ReadOnly MinTerm As Term
        Private ReadOnly Max As Integer
        Private ReadOnly MaxTerm As Term
        Private Shared ReadOnly Random As New System.Random()
        Private Shared ReadOnly Lock As New Object()

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Min = node.GetInteger("min", 0)
            Max = node.GetInteger("max", Integer.MaxValue)
            MinTerm = node.GetTerm("min", False)
            MaxTerm = node.GetTerm("max", False)
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?

            ' The null-conditional gives Nothing when no term was configured, and If then falls
            ' back to the fixed value read in the constructor.
            Dim low As Integer = If(MinTerm?.GetInteger(ctx), Min)
            Dim high As Integer = If(MaxTerm?.GetInteger(ctx), Max)

            ' Reversed bounds are swapped rather than rejected, so min 10 and max 3 draw from 3 to
            ' 10.
            If low > high Then
                Dim swap As Integer = low
                low = high
                high = swap
            End If

            ' Random.Next excludes its upper bound, so 1 is added to include high: bounds 3 and 10
            ' call Next(3, 11). At Integer.MaxValue the addition would overflow, so that value
            ' itself is never drawn.
            If high < Integer.MaxValue Then
                high += 1
            End If

            ' System.Random is not safe for concurrent use, so every draw from the shared instance
            ' is serialized. Returning inside SyncLock still releases the lock.
            SyncLock Lock
                Return Random.Next(low, high)
            End SyncLock

        End Function

        Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("random", 0, 2)
                RegisterLocalTerm("min", Nothing)
                RegisterLocalTerm("max", Nothing)
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term

                Return New RandomTerm(node)

            End Function

        End Class

    End Class

End Namespace
