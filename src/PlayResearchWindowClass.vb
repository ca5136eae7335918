''' <summary>
''' The research window of the SF screens (1024 x 768; SFScreenClass2 always, SFScreenClass on a
''' research order or in a campaign room): the same fields and purchase as OldResearchWindowClass
''' (ProcessingClass.BuyResearch), leaving for the play screen the scenario uses.
''' </summary>
Public Class PlayResearchWindowClass
    Inherits OldResearchWindowClass

    ''' <summary>tNewGfx is set for the new-look screens (RuleVar 839 = 1).</summary>
    Public Sub New(ByRef tGame As GameClass, Optional ByVal tNewGfx As Boolean = False)
        MyBase.New(tGame)
        NewGfx = tNewGfx
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim r As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        If r.Counter > -1 Then
            r = New WindowReturnClass
            SFWindowClass.BackToPlay(game, r)
        End If
        Return r
    End Function
End Class
