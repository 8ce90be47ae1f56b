' Defines two sort directions, where Ascending is 0 and Descending is 1 by default.
Namespace Queries

  Friend Enum Direction
    Ascending
    Descending
  End Enum

End Namespace
