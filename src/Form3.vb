''' <summary>
''' The order dialog: a small modal form in which the player confirms an order given on the map.
''' Its outcome goes to the window that asked for it, EditObj.form3windowClass, which takes it up
''' on its next tick (form3_returnInstruction, form3_data1 = the order, form3_orderResult). Orders
''' 35 (blow the bridge) and 36 (build a road or bridge) are carried out by EditObj.OrderUnit across
''' the side of its hex (OrderX, OrderY, OrderMap) that faces the selected hex; any other order is
''' only confirmed.
''' </summary>
Public Class Form3
    Inherits Form
    Dim game As GameClass
    Dim Question As New Label
    Dim OkButton As New Button
    Dim NoButton As New Button

    Public Sub New(ByVal tformref As Form1)
        Owner = tformref
        Text = "Order"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(360, 120)
        Question.SetBounds(12, 12, 336, 60)
        OkButton.SetBounds(176, 82, 80, 28)
        NoButton.SetBounds(268, 82, 80, 28)
        OkButton.Text = "OK"
        NoButton.Text = "Cancel"
        OkButton.DialogResult = DialogResult.OK
        NoButton.DialogResult = DialogResult.Cancel
        AcceptButton = OkButton
        CancelButton = NoButton
        Controls.AddRange(New Control() {Question, OkButton, NoButton})
    End Sub

    ''' <summary>
    ''' Asks for order tmode on data tdata and hands back the outcome. tdata1 to tdata3 are the
    ''' order's own values; the orders carried out here take theirs from EditObj.
    ''' </summary>
    Public Sub Initialize(ByVal tdata As DataClass, ByVal tmode As Integer, ByVal tdata1 As Integer, ByVal tdata2 As Integer, ByVal tgame As GameClass, Optional ByVal tdata3 As Integer = -1)
        game = tgame
        Dim e As EditClass = game.EditObj
        Dim facing As Integer = game.HandyFunctionsObj.HexFacing(e.OrderX, e.OrderY, e.OrderMap, game.SelectX, game.SelectY, e.MapSelected) - 1
        Select Case tmode
            Case 35 : Question.Text = "Blow the bridge with " & tdata.UnitObj(e.OrderUnit).Name & "?"
            Case 36 : Question.Text = "Build a road or bridge with " & tdata.UnitObj(e.OrderUnit).Name & "?"
            Case Else : Question.Text = "Carry out the order at " & game.HandyFunctionsObj.GetHexName(game.SelectX, game.SelectY, e.MapSelected, True) & "?"
        End Select
        Dim res As New OrderResult
        If ShowDialog(Owner) = DialogResult.OK Then
            res.OK = True
            If tmode = 35 And facing > -1 Then res = game.ProcessingObj.BlowBridge(e.OrderUnit, e.OrderX, e.OrderY, e.OrderMap, facing)
            If tmode = 36 And facing > -1 Then res = game.ProcessingObj.BuildInfra(e.OrderUnit, e.OrderX, e.OrderY, e.OrderMap, facing)
        End If
        If Not IsNothing(e.form3windowClass) Then
            e.form3windowClass.form3_data1 = tmode
            e.form3windowClass.form3_orderResult = res
            e.form3windowClass.form3_returnInstruction = True
        End If
        Dispose()
    End Sub
End Class
