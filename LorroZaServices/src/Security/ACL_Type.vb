' Numbers three ACL_Type kinds: Entity 0, EntityType 1 and Security 3, which leaves 2 unused.
Namespace Security

   Public Enum ACL_Type
      Entity
      EntityType
      Security = 3
   End Enum

End Namespace
