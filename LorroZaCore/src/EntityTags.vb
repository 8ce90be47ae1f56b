Imports Sydatra.Data
Imports Sydatra.Data.Entities

''' <summary>
''' Static helpers that act on tags across all entities; the private constructor stops instances
''' being made.
''' </summary>
Public NotInheritable Class EntityTags

   Private Sub New()
      MyBase.New()
   End Sub

   ''' <summary>Removes a tag from all entities.</summary>
   ''' <param name="tag">The tag to be removed.</param>
   Public Shared Sub Remove(tag As String)
      ' The tag is bound as a non-Unicode (ANSI) string parameter, as in the other two queries
      ' here.
      CurrentSession.GetQuery("EntityTags.Remove").
                     SetAnsiString("tag", tag).
                     Execute()
   End Sub

   ''' <summary>Renames a tag if it exists.</summary>
   ''' <param name="oldTag">The tag to be renamed.</param>
   ''' <param name="newTag">The new tag name.</param>
   Public Shared Sub Rename(oldTag As String, newTag As String)
      CurrentSession.GetQuery("EntityTags.Rename").
                     SetAnsiString("old", oldTag).
                     SetAnsiString("new", newTag).
                     Execute()
   End Sub

   ''' <summary>Identifies whether a tag is currently used by one or more entities.</summary>
   ''' <param name="tag">The tag to look for.</param>
   ''' <returns>True if the tag is being used, false otherwise.</returns>
   Public Shared Function IsUsed(tag As String) As Boolean
      ' Returns True only when the query result is exactly 1; any other value gives False.
      Return CurrentSession.GetQuery("EntityTags.IsUsed").
                     SetAnsiString("tag", tag).
                     [Result](Of Integer)() = 1
   End Function

End Class
