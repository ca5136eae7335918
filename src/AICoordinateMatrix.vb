''' <summary>A Coordinate per hex of an AI theater window (Width x Height from Top/Left), as AIMatrix holds Integers.</summary>
Public Class AICoordinateMatrix
    Public Value(,) As Coordinate
    Public Width As Integer
    Public Height As Integer
    Public Left As Integer
    Public Top As Integer
    Public ai As DC2AIClass

    Public Sub New(ByRef tai As DC2AIClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal ttop As Integer, ByVal tleft As Integer)
        ai = tai
        Width = twidth
        Height = theight
        Top = ttop
        Left = tleft
        Value = New Coordinate(Width, Height) {}
    End Sub
End Class
