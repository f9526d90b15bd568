''' <summary>
''' Lists byte offsets of fields inside an entity's memory block, which are added to the entity's
''' base address when reading or writing, together with a separate set of entity type codes.
''' </summary>
Public Class CEntity
    Enum EntityOffset As Integer
        EntityType = &H28
        ''' <summary>
        ''' CHandlingData reads only a single byte at this offset to get the vehicle's model index.
        ''' </summary>
        ModelID = &H2E
        SomeVectorX = &H90
        SomeVectorY = &H94
        SomeVectorZ = &H98
        LastDamageVectorX = &H190
        LastDamageVectorY = &H194
        LastDamageVectorZ = &H198
        HasCollidedWithAnything = &H150
        LastCollidedEntity = &H154
        LastDamagedEntity = &H1E4
        LastDamagedWeapon = &H1EC
        EntityHealth = &H1F0
        SomeVectorX2 = &H200
        SomeVectorY2 = &H202
        SomeVectorZ2 = &H204
        PlayerInfoStruct = &H228
        TargettedEntity = &H3A8
        dwVoiceHash = &H600
    End Enum
    Enum EntityType As Integer
        Pedestrian = &HDD
        Vehicle = &H9D
        DynamicObject = &H1D
        StaticObject = &H88
        Tree = &H5D
        World = 77
    End Enum

End Class
