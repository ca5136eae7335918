''' <summary>
''' The random screen: the page of event RuleVar(442), the tab pages of string list RuleVar(443)
''' and, with RuleVar(444) = 1, the map, shown as ManagementScreenClass shows its pages.
''' </summary>
Public Class RandomScreenClass2
    Inherits ManagementScreenClass

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, CInt(tgame.Data.RuleVar(442)), CInt(tgame.Data.RuleVar(443)), tgame.Data.RuleVar(444) = 1)
    End Sub
End Class
