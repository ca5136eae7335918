''' <summary>
''' Bundles the application's base directory, a DataClass reference and a HandyFunctionsclass built
''' with Nothing.
''' </summary>
Public Class GameClassSmall
    Public AppPath As String = System.AppDomain.CurrentDomain.BaseDirectory
    Public Data As DataClass
    Public HandyFunctionsObj As New HandyFunctionsclass(Nothing)
End Class
