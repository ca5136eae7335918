''' <summary>
''' The list model of ListSubPartClass and BigListSubPartClass. It holds the same rows as
''' ATListClass (add, ListCount, ListName, ListData, ListValue...).
''' </summary>
Public Class ListClass
    Inherits ATListClass
End Class
