Namespace Security

   ''' <summary>
   ''' Entity is 0, the default value, so an unset ACL_Type reads as Entity.
   ''' </summary>
   Public Enum ACL_Type
      Entity
      EntityType
   End Enum

End Namespace
