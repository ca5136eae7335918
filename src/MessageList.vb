''' <summary>The messages of a server exchange (ServerClass.Go starts a new one per command).</summary>
Public Class MessageList
End Class
