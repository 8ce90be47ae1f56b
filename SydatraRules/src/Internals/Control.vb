Namespace Internals

  ''' <summary>
  ''' A RuleSet returns early only on Abort; Break there counts as Continue.
  ''' </summary>
  Public Enum Control
    Abort  'stop executing a script completely
    Break  'stop executing the current sequence (ie: while loop) and move on
    [Continue]  'as simple as it sounds... next!
  End Enum

End Namespace
