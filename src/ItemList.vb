''' <summary>The items (stock) of a unit or location: Id = item type, Weight = quantity.</summary>
<Serializable()> Public Class ItemList
    Public list As New SimpleList
End Class
