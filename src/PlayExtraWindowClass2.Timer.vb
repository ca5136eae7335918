' Handles each timer tick. A queued popup text takes priority and opens the popup window.
' Otherwise a pending map refresh re-clicks the selected unit's position on the map window and
' redraws several dialogs. If neither applies, it returns an empty result.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    Public Overrides Function handleTimer() As WindowReturnClass

        Dim ret As New WindowReturnClass
        Dim a, b As Integer

        ' Length must exceed 1, so a one-character queued text is left queued and ignored.
        If IsNothing(game.EditObj.UDSpushedPopupText) = False AndAlso game.EditObj.UDSpushedPopupText.Length > 1 Then
            'if a popup text was quued, bring it up instead of whatever we were doing
            game.EditObj.UDSpopupText = game.EditObj.UDSpushedPopupText
            ' Clearing the queue stops the same popup reopening on the next tick.
            game.EditObj.UDSpushedPopupText = ""

            game.EditObj.PopupValue = 21
            ret.AddCommand(UserDialogsEnum.open_popup_window, 14)
            game.EditObj.MyDelegate = AddressOf PopUpRefresh

            ret.SetFlag(True)
            Return ret
        End If


        If timerRefreshMap Then

            ' The flag is reset first, so the refresh is consumed even when no unit is selected.
            timerRefreshMap = False
            If game.EditObj.UnitSelected > -1 Then

                a = game.EditObj.UnitSelected
                Dim tempWind As MapWindowClass2 = CType(formref.Screeny.GetWindow(GetType(MapWindowClass2)), MapWindowClass2)
                ' The map window's own click result becomes this tick's result.
                ret = tempWind.UdsClickUnit(game.Data.UnitObj(a).X, game.Data.UnitObj(a).Y, game.Data.UnitObj(a).Map, True)
                ret.AddCommand(UserDialogsEnum.draw_current_dialog, 12)
                ret.AddCommand(UserDialogsEnum.draw_current_dialog, 67)
                ret.AddCommand(UserDialogsEnum.draw_current_dialog, 68)
                ret.AddCommand(UserDialogsEnum.draw_current_dialog, 9)
                dostuff()

                ret.SetFlag(True)
                Return ret

            End If
        End If

        Return ret

    End Function

End Class
