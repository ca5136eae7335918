Imports System.Drawing.Text

''' <summary>
''' The running game: the engine objects, the screen geometry, the interface fonts, colours and
''' system bitmaps. One instance lives for the whole program (Form1.Game and DrawMod.TGame).
''' </summary>
Public Class GameClass
    ''' <summary>
    ''' The helper objects are built at the end of New and each one is handed this instance; by then
    ''' EditObj, the fonts, the system bitmaps and Data are already in place.
    ''' </summary>
    Public Data As DataClass
    Public EditObj As EditClass
    Public HandyFunctionsObj As HandyFunctionsclass
    Public TempCombat As CombatClass
    Public EventRelatedObj As EventRelatedClass
    Public ProcessingObj As ProcessingClass
    Public CustomBitmapObj As CustomBitmapClass
    Public NewAIObj As NewAIClass
    Public DC2AIObj As DC2AIClass
    Public AIObj As AIClass
    Public FormRef As Form1

    Public AIThread As System.Threading.Thread
    Public AIRunning As Boolean
    Public AIThreadRunning As Boolean

    ''' <summary>
    ''' These stay at 1024 by 768 unless other code changes them; nothing in this class resizes
    ''' them.
    ''' </summary>
    Public ScreenWidth As Integer = 1024
    Public ScreenHeight As Integer = 768
    Public RealScreenWidth As Integer = 1024
    Public CornerX As Integer
    Public CornerY As Integer
    ''' <summary>
    ''' Both start at -1, before any hex is picked. Form3 measures the facing of an order's hex side
    ''' from the order hex toward this hex.
    ''' </summary>
    Public SelectX As Integer = -1
    Public SelectY As Integer = -1
    Public IsWin10 As Boolean = True
    ''' <summary>When set, Form1 skips painting while it lacks the focus.</summary>
    Public noDrawNoFocus As Boolean

    ''' <summary>
    ''' The base directory is trimmed of any trailing slash or backslash and then gets one "/", so
    ''' it always ends in exactly one "/". For example, "C:\game\" becomes "C:\game/". Callers then
    ''' append names such as "scenarios" or "fonts/" directly. The menu's load dialog strips this
    ''' prefix from a chosen file to get a relative path.
    ''' </summary>
    Public AppPath As String = System.AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & "/"
    ''' <summary>
    ''' This is set in New to AppPath plus "savegames/". The menu's load dialog opens in this
    ''' folder.
    ''' </summary>
    Public AppPath_SAVEGAMES As String
    Public ModScenarioDir As String = ""
    Public ModIntroType As Integer = 1
    Public ModOpeningSoundtrack As String = "opening.wav"
    Public EmpireStyle As Boolean
    Public SuperAdminRights As Boolean = False
    Public UserTestMode As Boolean
    Public AllowHeightMap As Boolean = True
    Public EditorBlock As Boolean
    Public EditorBlockSimple As Boolean
    ''' <summary>Metrics stay off: both are empty.</summary>
    Public MetricsURL As String = ""
    Public Metrics2URL As String = ""

#Region "Fonts"
    ''' <summary>The private fonts from AppPath\fonts, or the installed fonts when there are none.</summary>
    Public FontCol As FontCollection
    ''' <summary>
    ''' LoadFonts makes all of these in GraphicsUnit.Pixel, so their sizes are pixel heights, not
    ''' points. Family 0 or 1 comes from FontCol through FontFamilyNr.
    ''' </summary>
    Public BradatroFont1, BradatroFont2, BradatroFont3, BradatroFont4, BradatroFont4b, BradatroFont5, BradatroFont6 As Font
    Public BradatroFont7, BradatroFont8, BradatroFont8b, BradatroFont8c, BradatroFont9, BradatroFont10 As Font
    Public BradatroFont11, BradatroFont11b, BradatroFont12, BradatroFont13, BradatroFont14, BradatroFont15 As Font
    Public BradatroFont16, bradatroFont18 As Font
    Public VicFont1, VicFont2, VicFont3, VicFont6 As Font
    Public introfont1b, introfont2b, introfont3, introFont1, introFont2 As Font
    Public PridaniaFont1, PridaniaFont3 As Font
    ''' <summary>Fonts asked for by name through AddDynFont; DynFontKey holds name|size|style|unit.</summary>
    Public DynFont() As Font
    Public DynFontKey() As String
    ''' <summary>
    ''' -1 means no dynamic font yet, so AddDynFont's lookup loop (0 To -1) does not run at first.
    ''' AddDynFont needs LoadFonts to have run, because the arrays and DynFontCol are created there.
    ''' </summary>
    Public DynFontCounter As Integer = -1
    Private DynFontCol As PrivateFontCollection
#End Region

#Region "Colours"
    ''' <summary>
    ''' Color.FromArgb takes alpha first. The Shade colours are black at 128 or 160 alpha, i.e.
    ''' translucent overlays; the others are mostly opaque.
    ''' </summary>
    Public VicColor1 As Color = Color.FromArgb(255, 235, 225, 200)
    Public VicColor1Shade As Color = Color.FromArgb(128, 0, 0, 0)
    Public VicColor2 As Color = Color.FromArgb(255, 220, 210, 185)
    Public VicColor2Shade As Color = Color.FromArgb(160, 0, 0, 0)
    Public VicColor3 As Color = Color.FromArgb(96, 200, 190, 160)
    Public VicColor4 As Color = Color.FromArgb(160, 20, 20, 16)
    Public VicColor5 As Color = Color.FromArgb(255, 255, 220, 120)
    Public viccolor7 As Color = Color.FromArgb(128, 200, 170, 90)
    Public BradatroCol1 As Color = Color.FromArgb(255, 70, 80, 90)
    Public BradatroCol2 As Color = Color.FromArgb(255, 30, 35, 40)
    Public BradatroCol3 As Color = Color.FromArgb(255, 150, 160, 170)
    Public BradatroCol4 As Color = Color.FromArgb(255, 110, 120, 130)
    Public PridaniaColor2 As Color = Color.FromArgb(255, 240, 230, 200)
    Public PridaniaColor2Shade As Color = Color.FromArgb(160, 0, 0, 0)
    Public PridaniaColor3 As Color = Color.FromArgb(255, 90, 75, 50)
    Public PridaniaColor8 As Color = Color.FromArgb(255, 60, 50, 35)
    Public GameCol2 As Color = Color.FromArgb(255, 120, 120, 110)
#End Region

#Region "System bitmaps (BitmapStore ids)"
    ''' <summary>
    ''' Each field holds the id that BitmapStore.AddFile returned for its file, assigned in
    ''' LoadSystemGraphics. The files flagged big are marked there by Sys's second argument.
    ''' </summary>
    Public BACKGROUND1BRADATRO, BACKGROUND2BRADATRO, BACKGROUND3BRADATRO, MARCBOTBAR, MARCLARGETAB, LOGOFLATTINY As Integer
    Public BACKBUTTON, MARCARROW, OKBALL, VSLIDER, BUTTONLEFT, BUTTONRIGHT, BUTTONLEFT2, BUTTONRIGHT2 As Integer
    Public BUTTONMARC1, BUTTONMARC1b, MARCBACK1, MARCBACK2, MARCBACK3, MARCBACK4, MARCBACK1B, MARCBACK2B, MARCBACK3B, MARCBACK4B As Integer
    Public LISTBACK, LISTBLOCK, LISTUP, LISTDOWN, PAPERBACK1, PAPERBACK2, PAPERBACK3 As Integer
    Public DEFAULTCOUNTER, DEFAULTCOUNTERBIG, DEFAULTCOUNTERSMALL, DC4COUNTER, WHITEHEX As Integer
    Public DC4_BUTTON2A, DC4_BUTTON2B, DC4_ICONS, DC4_COLLAPSE1, DC4_COLLAPSE2, DC4_FIREMODE, DC4_DEFMODE, DC4_SMALLBARHORIZ As Integer
    Public HEIGHTMAP_TRANS_LINE, HEIGHTMAP_TRANS_SHADOW, HEIGHTMAP_LINE1, HEIGHTMAP_LINE2, HEIGHTMAP_LINE3 As Integer
    Public HEIGHTMAP_SHADOW1, HEIGHTMAP_SHADOW2, HEIGHTMAP_SHADOW3, HEIGHTMAP_BEACH As Integer
    Public MARCCARD1A, MARCCARD2A, MARCCARD3A, MARCCARD4A, MARCCARD5A, MARCCARD6A As Integer
    Public MARCCARD1B, MARCCARD2B, MARCCARD3B, MARCCARD4B, MARCCARD5B, MARCCARD6B As Integer
    Public MARCCARD1C, MARCCARD2C, MARCCARD3C, MARCCARD4C, MARCCARD5C, MARCCARD6C As Integer
    Public MINICARD, MINICARDBIG, ACTIONFRAME As Integer
    Public ICONAP1, ICONSU1, ICONSUP2, ICONSTR, ICONFLAG, ICONIN1, ICONRD1, ICONEX1, ICONMO1, ICONEN1, ICONEX1_VARIED As Integer
    Public ICONHQPOW, ICONSUPATT, ICONSUPDEF, ICONVIGOR, ICONEP, SUPPLIESSYMBOL As Integer
    Public BUTTONTRANSFER, BUTTONLOAD, BUTTONHQUNIT, BUTTONBLOWBRIDGE, BUTTONBUILDROAD, BUTTONSTRATEGIC, BUTTONATTACK, BUTTONARTATTACK As Integer
    Public FIRELISTICONS, COMBATART1, COMBATART2, COMBATICONS, SMALLCHAR1, SMALLCHAR2, VRSPLASH, MGSPLASH As Integer
    ''' <summary>NATO(n) is the id of counter symbol n.</summary>
    Public NATO() As Integer
    ''' <summary>Action card backgrounds, drawn directly.</summary>
    Public CARD1, CARD2, CARD3, CARD4, CARD5 As Bitmap
    ''' <summary>
    ''' SPRITE64(e1..e6) turns six 0/1 hex edge flags into a cell of an 8 by 8 sprite sheet;
    ''' SHEETX/SHEETY give that cell's column and row.
    ''' </summary>
    Public SPRITE64(1, 1, 1, 1, 1, 1) As Integer
    ''' <summary>
    ''' Cell i of the 8 by 8 sheet sits in column i Mod 8 and row i \ 8. For example, cell 13 is at
    ''' column 5, row 1.
    ''' </summary>
    Public SHEETX(63) As Integer
    Public SHEETY(63) As Integer
#End Region

    Public Sub New()
        ' This is set before anything else, so any code reaching DrawMod.TGame during the rest of
        ' construction already finds this instance.
        DrawMod.TGame = Me
        AppPath_SAVEGAMES = AppPath & "savegames/"
        ' The folders the game writes into (PDF reports, logs, saves, scenarios) exist from the start.
        For Each folder As String In {"documentation", "logs", "savegames", "scenarios"}
            ' CreateDirectory does nothing when the folder already exists, so this is harmless on
            ' every start.
            IO.Directory.CreateDirectory(AppPath & folder)
        Next
        ' EditObj comes first. The menu reads settings such as ShowInitialMenu and the PBEM++ user
        ' name from it.
        EditObj = New EditClass(AppPath & "editobj.txt")
        LoadFonts()
        LoadSystemGraphics()
        ' Data is created after the fonts and bitmaps and before the helpers, which all receive Me
        ' and can reach it through this instance.
        Data = New DataClass(25, 25, True)
        HandyFunctionsObj = New HandyFunctionsclass(Me)
        ProcessingObj = New ProcessingClass(Me)
        EventRelatedObj = New EventRelatedClass(Me)
        CustomBitmapObj = New CustomBitmapClass(Me)
        NewAIObj = New NewAIClass(Me)
        DC2AIObj = New DC2AIClass(Me)
        AIObj = New AIClass(Me)
    End Sub

    ''' <summary>Whether DLC nr was bought: that is the store's answer, and without a store nothing is bought.</summary>
    Public Function CheckDLCpresent(ByVal nr As Integer) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Only a private collection is indexed. With the installed-font fallback, every family number
    ''' gives the generic sans serif, so installed fonts are never picked by index.
    ''' </summary>
    Private Function FontFamilyNr(ByVal nr As Integer) As FontFamily
        If TypeOf FontCol Is PrivateFontCollection Then Return FontCol.Families(nr)
        Return FontFamily.GenericSansSerif
    End Function

    ''' <summary>
    ''' The size is in pixels. Family is the 0 or 1 index described in LoadFonts.
    ''' </summary>
    Private Function MakeFont(ByVal family As Integer, ByVal size As Single, ByVal style As FontStyle) As Font
        Return New Font(FontFamilyNr(family), size, style, GraphicsUnit.Pixel)
    End Function

    ''' <summary>Family 0 is the heading face, family 1 the text face (as CustomBitmapClass uses it).</summary>
    Private Sub LoadFonts()
        Dim pfc As New PrivateFontCollection
        Dim dir As String = AppPath & "fonts/"
        If IO.Directory.Exists(dir) Then
            For Each f As String In IO.Directory.GetFiles(dir)
                ' The extension check is case-insensitive through ToLower. Files of any other type
                ' in the folder are skipped.
                If f.ToLower.EndsWith(".ttf") Or f.ToLower.EndsWith(".otf") Then pfc.AddFontFile(f)
            Next
        End If
        ' At least two families are needed because MakeFont asks for indices 0 and 1. With one
        ' font file or none, every MakeFont font falls back to the generic sans serif.
        If pfc.Families.Length >= 2 Then FontCol = pfc Else FontCol = New InstalledFontCollection
        BradatroFont1 = MakeFont(0, 22, FontStyle.Bold)
        BradatroFont2 = MakeFont(0, 18, FontStyle.Bold)
        BradatroFont3 = MakeFont(0, 16, FontStyle.Bold)
        BradatroFont4 = MakeFont(0, 14, FontStyle.Bold)
        ' This font always uses the generic monospace family, whatever the fonts folder holds.
        BradatroFont4b = New Font(FontFamily.GenericMonospace, 13, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont5 = MakeFont(1, 13, FontStyle.Regular)
        BradatroFont6 = MakeFont(0, 18, FontStyle.Bold)
        BradatroFont7 = MakeFont(1, 11, FontStyle.Regular)
        BradatroFont8 = MakeFont(1, 13, FontStyle.Regular)
        BradatroFont8b = MakeFont(0, 12, FontStyle.Bold)
        BradatroFont8c = MakeFont(1, 11, FontStyle.Regular)
        BradatroFont9 = MakeFont(1, 10, FontStyle.Bold)
        BradatroFont10 = MakeFont(0, 14, FontStyle.Bold)
        BradatroFont11 = MakeFont(0, 12, FontStyle.Bold)
        BradatroFont11b = MakeFont(0, 12, FontStyle.Bold)
        BradatroFont12 = MakeFont(1, 11, FontStyle.Bold)
        BradatroFont13 = MakeFont(1, 9, FontStyle.Regular)
        BradatroFont14 = MakeFont(0, 11, FontStyle.Bold)
        BradatroFont15 = MakeFont(1, 9, FontStyle.Bold)
        BradatroFont16 = MakeFont(1, 10, FontStyle.Bold)
        bradatroFont18 = MakeFont(0, 12, FontStyle.Bold)
        VicFont1 = MakeFont(0, 16, FontStyle.Bold)
        VicFont2 = MakeFont(1, 12, FontStyle.Regular)
        VicFont3 = MakeFont(1, 13, FontStyle.Regular)
        VicFont6 = MakeFont(1, 10, FontStyle.Bold)
        introfont1b = MakeFont(0, 36, FontStyle.Bold)
        introfont2b = MakeFont(0, 24, FontStyle.Regular)
        introfont3 = MakeFont(0, 18, FontStyle.Regular)
        introFont1 = MakeFont(0, 28, FontStyle.Bold)
        introFont2 = MakeFont(0, 24, FontStyle.Bold)
        PridaniaFont1 = MakeFont(0, 18, FontStyle.Bold)
        PridaniaFont3 = MakeFont(1, 14, FontStyle.Regular)
        ' The arrays start with one empty slot, which ReDim Preserve reuses for the first dynamic
        ' font. DynFontCol is kept apart from FontCol, so files added later cannot shift the
        ' families 0 and 1 used above.
        ReDim DynFont(0)
        ReDim DynFontKey(0)
        DynFontCol = New PrivateFontCollection
    End Sub

    ''' <summary>
    ''' Returns the DynFont index of fontName (a file in AppPath\fonts, e.g. "ARIAL.TTF", else the
    ''' installed font of that name, else a sans serif) at size and style; forPdf sizes it in points
    ''' instead of pixels. The same request gives the same index again.
    ''' </summary>
    Public Function AddDynFont(ByVal fontName As String, ByVal size As Integer, ByVal style As Integer, Optional ByVal forPdf As Boolean = False) As Integer
        ' The name is lowercased, so "ARIAL.TTF" and "arial.ttf" share one entry. forPdf is part
        ' of the key because the same size in points is a different font. Example key:
        ' "arial.ttf|12|1|False".
        Dim key As String = LCase(fontName) & "|" & size & "|" & style & "|" & forPdf
        For i As Integer = 0 To DynFontCounter
            If DynFontKey(i) = key Then Return i
        Next
        ' A size below 1 returns -1 and is never stored, so callers must expect -1 as well as a
        ' valid index.
        If size < 1 Then Return -1
        Dim fam As FontFamily = Nothing
        Dim file As String = AppPath & "fonts/" & fontName
        If IO.File.Exists(file) Then
            ' The family count is compared before and after AddFontFile. A file that adds no new
            ' family leaves fam empty and falls through to the lookup by name.
            Dim before As Integer = DynFontCol.Families.Length
            DynFontCol.AddFontFile(file)
            If DynFontCol.Families.Length > before Then fam = DynFontCol.Families(DynFontCol.Families.Length - 1)
        End If
        If IsNothing(fam) Then
            ' The extension is dropped and case ignored. For example, "ARIAL.TTF" is matched
            ' against installed families named "arial".
            Dim wanted As String = LCase(IO.Path.GetFileNameWithoutExtension(fontName))
            For Each ff As FontFamily In New InstalledFontCollection().Families
                If LCase(ff.Name) = wanted Then fam = ff : Exit For
            Next
        End If
        ' This is the last fallback, so every accepted request gets some font.
        If IsNothing(fam) Then fam = FontFamily.GenericSansSerif
        DynFontCounter += 1
        ' The arrays grow by one and keep earlier entries, so an index already returned to a
        ' caller stays valid.
        ReDim Preserve DynFont(DynFontCounter)
        ReDim Preserve DynFontKey(DynFontCounter)
        ' style is cast to FontStyle flags. For example, 3 is Bold (1) plus Italic (2). forPdf
        ' selects points instead of pixels.
        DynFont(DynFontCounter) = New Font(fam, size, CType(style, FontStyle), If(forPdf, GraphicsUnit.Point, GraphicsUnit.Pixel))
        DynFontKey(DynFontCounter) = key
        Return DynFontCounter
    End Function

    ''' <summary>
    ''' name may include subfolders. For example, "cards/card1a" becomes
    ''' systemgraphics/cards/card1a.png. big is passed to AddFile as its third argument.
    ''' </summary>
    Private Function Sys(ByVal name As String, Optional ByVal big As Boolean = False) As Integer
        Return BitmapStore.AddFile("systemgraphics/" & name & ".png", True, big, False)
    End Function

    Private Function SysBitmap(ByVal name As String) As Bitmap
        ' This registers the file and fetches its Bitmap at once. CARD1 to CARD5 are filled this
        ' way instead of by id.
        Return BitmapStore.GetBitmap(Sys(name))
    End Function

    ''' <summary>Registers the interface art with BitmapStore (a missing file is a blank placeholder).</summary>
    Private Sub LoadSystemGraphics()
        BACKGROUND1BRADATRO = Sys("background1") : BACKGROUND2BRADATRO = Sys("background2") : BACKGROUND3BRADATRO = Sys("background3")
        MARCBOTBAR = Sys("botbar") : MARCLARGETAB = Sys("largetab") : LOGOFLATTINY = Sys("logotiny")
        BACKBUTTON = Sys("backbutton") : MARCARROW = Sys("arrow") : OKBALL = Sys("okball")
        VSLIDER = Sys("vslider") : BUTTONLEFT = Sys("buttonleft") : BUTTONRIGHT = Sys("buttonright")
        BUTTONLEFT2 = Sys("buttonleft2") : BUTTONRIGHT2 = Sys("buttonright2")
        BUTTONMARC1 = Sys("button1") : BUTTONMARC1b = Sys("button1b")
        MARCBACK1 = Sys("back1") : MARCBACK2 = Sys("back2") : MARCBACK3 = Sys("back3") : MARCBACK4 = Sys("back4")
        MARCBACK1B = Sys("back1b") : MARCBACK2B = Sys("back2b") : MARCBACK3B = Sys("back3b") : MARCBACK4B = Sys("back4b")
        LISTBACK = Sys("listback") : LISTBLOCK = Sys("listblock") : LISTUP = Sys("listup") : LISTDOWN = Sys("listdown")
        PAPERBACK1 = Sys("paperback1") : PAPERBACK2 = Sys("paperback2") : PAPERBACK3 = Sys("paperback3")
        DEFAULTCOUNTER = Sys("counter") : DEFAULTCOUNTERBIG = Sys("counterbig") : DEFAULTCOUNTERSMALL = Sys("countersmall")
        DC4COUNTER = Sys("counter2", True) : WHITEHEX = Sys("whitehex", True)
        DC4_BUTTON2A = Sys("button2a") : DC4_BUTTON2B = Sys("button2b") : DC4_ICONS = Sys("icons")
        DC4_COLLAPSE1 = Sys("collapse1") : DC4_COLLAPSE2 = Sys("collapse2")
        DC4_FIREMODE = Sys("firemode") : DC4_DEFMODE = Sys("defmode") : DC4_SMALLBARHORIZ = Sys("smallbarhoriz")
        HEIGHTMAP_TRANS_LINE = Sys("heightmap/trans_line", True) : HEIGHTMAP_TRANS_SHADOW = Sys("heightmap/trans_shadow", True)
        HEIGHTMAP_LINE1 = Sys("heightmap/line1", True) : HEIGHTMAP_LINE2 = Sys("heightmap/line2", True) : HEIGHTMAP_LINE3 = Sys("heightmap/line3", True)
        HEIGHTMAP_SHADOW1 = Sys("heightmap/shadow1", True) : HEIGHTMAP_SHADOW2 = Sys("heightmap/shadow2", True)
        HEIGHTMAP_SHADOW3 = Sys("heightmap/shadow3", True) : HEIGHTMAP_BEACH = Sys("heightmap/beach", True)
        MARCCARD1A = Sys("cards/card1a") : MARCCARD2A = Sys("cards/card2a") : MARCCARD3A = Sys("cards/card3a")
        MARCCARD4A = Sys("cards/card4a") : MARCCARD5A = Sys("cards/card5a") : MARCCARD6A = Sys("cards/card6a")
        MARCCARD1B = Sys("cards/card1b") : MARCCARD2B = Sys("cards/card2b") : MARCCARD3B = Sys("cards/card3b")
        MARCCARD4B = Sys("cards/card4b") : MARCCARD5B = Sys("cards/card5b") : MARCCARD6B = Sys("cards/card6b")
        MARCCARD1C = Sys("cards/card1c") : MARCCARD2C = Sys("cards/card2c") : MARCCARD3C = Sys("cards/card3c")
        MARCCARD4C = Sys("cards/card4c") : MARCCARD5C = Sys("cards/card5c") : MARCCARD6C = Sys("cards/card6c")
        MINICARD = Sys("cards/minicard") : MINICARDBIG = Sys("cards/minicardbig") : ACTIONFRAME = Sys("cards/actionframe")
        CARD1 = SysBitmap("cards/card1") : CARD2 = SysBitmap("cards/card2") : CARD3 = SysBitmap("cards/card3")
        CARD4 = SysBitmap("cards/card4") : CARD5 = SysBitmap("cards/card5")
        ICONAP1 = Sys("icons/ap") : ICONSU1 = Sys("icons/su") : ICONSUP2 = Sys("icons/sup") : ICONSTR = Sys("icons/str")
        ICONFLAG = Sys("icons/flag") : ICONIN1 = Sys("icons/in") : ICONRD1 = Sys("icons/rd") : ICONEX1 = Sys("icons/ex")
        ICONMO1 = Sys("icons/mo") : ICONEN1 = Sys("icons/en") : ICONEX1_VARIED = Sys("icons/ex_varied")
        ICONHQPOW = Sys("icons/hqpow") : ICONSUPATT = Sys("icons/supatt") : ICONSUPDEF = Sys("icons/supdef")
        ICONVIGOR = Sys("icons/vigor") : ICONEP = Sys("icons/ep") : SUPPLIESSYMBOL = Sys("icons/supplies")
        BUTTONTRANSFER = Sys("buttons/transfer") : BUTTONLOAD = Sys("buttons/load") : BUTTONHQUNIT = Sys("buttons/hqunit")
        BUTTONBLOWBRIDGE = Sys("buttons/blowbridge") : BUTTONBUILDROAD = Sys("buttons/buildroad")
        BUTTONSTRATEGIC = Sys("buttons/strategic") : BUTTONATTACK = Sys("buttons/attack") : BUTTONARTATTACK = Sys("buttons/artattack")
        FIRELISTICONS = Sys("firelisticons", True) : COMBATART1 = Sys("combatart1") : COMBATART2 = Sys("combatart2")
        COMBATICONS = Sys("combaticons") : SMALLCHAR1 = Sys("smallchar1") : SMALLCHAR2 = Sys("smallchar2")
        VRSPLASH = Sys("splash1") : MGSPLASH = Sys("splash2")
        ' This holds 100 counter symbol ids, taken from nato0.png to nato99.png.
        ReDim NATO(99)
        For i As Integer = 0 To 99
            NATO(i) = Sys("nato/nato" & i.ToString)
        Next
        For i As Integer = 0 To 63
            ' Bit k of i is edge flag k+1, so each of the 64 flag combinations gets its own cell
            ' exactly once. For example, i = 13 (binary 001101) sets SPRITE64(1,0,1,1,0,0) = 13,
            ' which lies at SHEETX 5 and SHEETY 1.
            SPRITE64(i And 1, (i >> 1) And 1, (i >> 2) And 1, (i >> 3) And 1, (i >> 4) And 1, (i >> 5) And 1) = i
            SHEETX(i) = i Mod 8
            SHEETY(i) = i \ 8
        Next
    End Sub
End Class
