' Passed as HexNeighbour's map argument: map 0.
Public Enum OrientationLayout
    Pointy = 0
End Enum
