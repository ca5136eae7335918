''' <summary>
''' The small coordinate of the AI's large came-from matrices (91 x 161 x 151 entries): x, y
''' and map as Short.
''' </summary>
Public Structure sCoordinate
    Public x As Short
    Public y As Short
    Public map As Short
    Public onmap As Boolean
End Structure
