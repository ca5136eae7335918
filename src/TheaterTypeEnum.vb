' SFTypeClass.Theater: 0 land, 1 sea, 2 air.
Public Enum TheaterTypeEnum
    Sea = 1
    Air = 2
End Enum
