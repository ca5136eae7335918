''' <summary>
''' Carries a pass flag, a warning flag and a message text together.
''' </summary>
Public Class DependencyClass
    Public ok As Boolean
    Public warning As Boolean
    Public text As String
End Class
