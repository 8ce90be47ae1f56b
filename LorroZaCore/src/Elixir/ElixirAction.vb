' Lists seven Elixir action values, numbered zero through six in order.
Namespace Elixir

    Public Enum ElixirAction
        Generate
        [Release]
        Reserve
        Inquire
        Issue
        Confirm
        Statistics
    End Enum

End Namespace
