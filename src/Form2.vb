''' <summary>
''' A text-editing dialog for one string field of the given data, or for a message to another
''' regime. The constructor takes the calling form and disables it. Initialize then loads the field
''' chosen by type and nr (and nr2 for type 3) into TextBox1 and sets the prompt in Label1. OK
''' writes the text back to that same field, or for type 7 sends it as a message. Both buttons close
''' the dialog, re-enable the caller, call its DoRefresh and bring it forward. Initialize must run
''' before either button is clicked, because the handlers read type, nr and Data.
''' </summary>
Public Class Form2
    ''' <summary>
    ''' The calling form. It stays disabled while this dialog is open and both buttons restore it.
    ''' </summary>
    Private formref As Form1

    ''' <summary>
    ''' Selects the edited field in both Initialize and Button1_Click; 1 to 6 and 8 to 14 map to a
    ''' field, and 7 means a message. For a value with no branch, the text box and label keep their
    ''' designer values and OK only closes the dialog.
    ''' </summary>
    Public type As Integer

    ''' <summary>
    ''' Index into the collection that type selects; for type 7 it is the index of the receiving
    ''' regime.
    ''' </summary>
    Public nr As Integer

    'only needed for message2
    Public nr2 As Integer

    Public Data As DataClass

    Sub New(tformref As Form)

        formref = tformref
        ' The caller is disabled before the controls are built, so only Button1 or Button2 enable
        ' it again.
        formref.Enabled = False

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
    

    ''' <summary>
    ''' tnr2 defaults to -1 and only type 3 reads it. Type 7 has no load branch, so the text box
    ''' starts with its designer text.
    ''' </summary>
    Sub Initialize(tData As DataClass, ttype As Integer, tnr As Integer, Optional tnr2 As Integer = -1)
        type = ttype
        nr = tnr
        nr2 = tnr2
        Data = tData

        Me.BringToFront()

        If type = 1 Then
            TextBox1.Text = Data.SFTypeObj(nr).Description
        ElseIf type = 2 Then
            TextBox1.Text = Data.Description
        ElseIf type = 3 Then
            TextBox1.Text = Data.EventObj(nr).CommandList(nr2).DataString
        ElseIf type = 4 Then
            TextBox1.Text = Data.ActionCardObj(nr).Text
        ElseIf type = 5 Then
            TextBox1.Text = Data.ResearchObj(nr).Text
        ElseIf type = 6 Then
            TextBox1.Text = Data.HistoricalUnitObj(nr).Descript
        ElseIf type = 8 Then
            TextBox1.Text = Data.LocTypeObj(nr).Description
        ElseIf type = 9 Then
            TextBox1.Text = Data.ActionCardObj(nr).MouseOver
        ElseIf type = 10 Then
            TextBox1.Text = Data.LandscapeTypeObj(nr).Description
        ElseIf type = 11 Then
            TextBox1.Text = Data.PeopleObj(nr).Description
        ElseIf type = 12 Then
            TextBox1.Text = Data.StringListObj(nr).Description
        ElseIf type = 13 Then
            TextBox1.Text = Data.LibraryObj(nr).information
        ElseIf type = 14 Then
            TextBox1.Text = Data.LibVarObj(nr).information
        End If

        Button1.Text = "OK"

        If type = 1 Then Label1.Text = "Give description for SFType"
        If type = 2 Then Label1.Text = "Give scenario description"
        If type = 3 Then Label1.Text = "Give Message2 text"
        If type = 4 Then Label1.Text = "Give Action Card Text"
        If type = 5 Then Label1.Text = "Give Researchfield description Text"
        If type = 6 Then Label1.Text = "Give Commander description Text"
        ' Type 7 takes the regime name from the global game data, not from Data.
        If type = 7 Then Label1.Text = "Text Message for " & DrawMod.TGame.Data.RegimeObj(nr).Name
        If type = 8 Then Label1.Text = "Give LocType description Text"
        If type = 9 Then Label1.Text = "Give Actioncard Mouse over text"
        If type = 10 Then Label1.Text = "Give description for landscape type"
        If type = 11 Then Label1.Text = "Give description for people"
        If type = 12 Then Label1.Text = "Give description for stringlist"
        If type = 13 Then Label1.Text = "Give description for library"
        If type = 14 Then Label1.Text = "Give description for libvar"

        Me.Show()
        Me.Focus()

    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        If type = 1 Then
            Data.SFTypeObj(nr).Description = TextBox1.Text
        ElseIf type = 2 Then
            Data.Description = TextBox1.Text
        ElseIf type = 3 Then
            Data.EventObj(nr).CommandList(nr2).DataString = TextBox1.Text
        ElseIf type = 4 Then
            Data.ActionCardObj(nr).Text = TextBox1.Text
        ElseIf type = 5 Then
            Data.ResearchObj(nr).Text = TextBox1.Text
        ElseIf type = 6 Then
            Data.HistoricalUnitObj(nr).Descript = TextBox1.Text
        ElseIf type = 7 Then
            ' A message is sent only if its length is between 2 and 3999 characters. For example,
            ' "Hi" (2) is sent and "H" (1) is cancelled, but the dialog still closes. At 4000 or
            ' more characters the dialog stays open through Exit Sub, so the text can be
            ' shortened.
            If Len(TextBox1.Text) > 1 And Len(TextBox1.Text) < 4000 Then
                ' The recipient, regime nr, gets the text, headed by the name of the regime whose
                ' turn it is.
                DrawMod.TGame.HandyFunctionsObj.AddMessageForOne("MESSAGE FROM " & DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).Name & vbNewLine & vbNewLine & "'" & TextBox1.Text & "'", nr, -1, 0, "")
                ' The sender, the regime at Data.Turn, gets its own copy, headed by the
                ' recipient's name.
                DrawMod.TGame.HandyFunctionsObj.AddMessageForOne("YOUR MESSAGE TO " & DrawMod.TGame.Data.RegimeObj(nr).Name & vbNewLine & vbNewLine & "'" & TextBox1.Text & "'", DrawMod.TGame.Data.Turn, -1, 0, "")
                MsgBox("Your message has been sent!", , "Decisive Campaigns : Ardennes")
            Else
                If Len(TextBox1.Text) < 4000 Then
                    MsgBox("Cancelled. Your message has not been sent because there was 1 or less characters in it.", , "Decisive Campaigns : Ardennes")
                Else
                    MsgBox("To many characters. currently " & Str(Len(TextBox1.Text)) & ". should be less then 1000", , "Decisive Campaigns : Ardennes")
                    Exit Sub
                End If
            End If
        ElseIf type = 8 Then
            Data.LocTypeObj(nr).Description = TextBox1.Text
        ElseIf type = 9 Then
            Data.ActionCardObj(nr).MouseOver = TextBox1.Text
        ElseIf type = 10 Then
            Data.LandscapeTypeObj(nr).Description = TextBox1.Text
        ElseIf type = 11 Then
            Data.PeopleObj(nr).Description = TextBox1.Text
        ElseIf type = 12 Then
            Data.StringListObj(nr).Description = TextBox1.Text
        ElseIf type = 13 Then
            Data.LibraryObj(nr).information = TextBox1.Text
        ElseIf type = 14 Then
            Data.LibVarObj(nr).information = TextBox1.Text
        End If

        ' Each successful path ends here, so the caller is refreshed after the field has been
        ' written.
        Me.Close()
        formref.Enabled = True
        formref.DoRefresh()
        formref.Show()
        formref.Focus()
    End Sub

    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        ' Cancel leaves every data field unchanged but still refreshes the caller.
        Me.Close()
        formref.Enabled = True
        formref.DoRefresh()
        formref.Show()
        formref.Focus()

    End Sub
End Class
