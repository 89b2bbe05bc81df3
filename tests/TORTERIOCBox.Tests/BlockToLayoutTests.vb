Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.CBox
Imports Cad = Bricscad.ApplicationServices.Application
Imports Settings = TORTERIO.CBox.My.MySettings
Imports Sheet = TORTERIO.CBox.AcScriptObjects_CARPET_BlockToLayout.myLayout

''' <summary>
''' The block-to-layout item started at Main(doc) on a drawing opened in the CAD stand-in,
''' then its window worked through its controls; then the rules these jobs rest on. The scene
''' (BlockToLayoutScene): R1 is 4000 x 2000 (80 x 40 at 1:50), M1 15000 x 10000, BIG 30000 x 20000.
''' </summary>
Public Class BlockToLayoutTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit disposes each test's instance after the test, so every window left open is closed
    ''' here, through the same UI.Run that German builds them on; the next test's Window and
    ''' Windows.Single then see only their own window.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        UI.Run(Sub() Windows.ForEach(Sub(f) f.Close()))
    End Sub

    ''' <summary>
    ''' Read afresh on each call rather than kept, so a check always looks at whichever document is
    ''' active at that moment.
    ''' </summary>
    Private Shared Function Active() As Database
        Return Cad.DocumentManager.MdiActiveDocument.Database
    End Function

    ''' <summary>
    ''' Selecting the name is what puts that layout's myLayout into PG_Layout; reading the grid
    ''' straight after relies on the selection handler having run during the assignment.
    ''' </summary>
    Private Shared Function Shown(f As F_CARPET_BlockToLayout, layoutName As String) As Sheet
        f.LB_Layouts.SelectedItem = layoutName
        Return CType(f.PG_Layout.SelectedObject, Sheet)
    End Function

    <Fact>
    Public Sub MainOpensOneWindowOnTheDrawingWithSettingsBlocksAndLayouts()
        German(Sub()
                   Dim doc = OpenDrawing(Drawing())
                   Dim tpl = Template()
                   Dim f = Window(doc, tpl, "NAME", "CARPET*")
                   Assert.True(f.Visible)
                   ' TB_Current holds the drawing's file name only, not the full path that
                   ' OpenDrawing saved it under.
                   Assert.Equal(("zeichnung.dwg", tpl, "NAME", "CARPET*"), (f.TB_Current.Text, f.TB_LayoutsPath.Text, f.TB_DisplayName.Text, f.TB_LayerFilter.Text))
                   ' R1 appears three times and is numbered R1, R1#001, R1#002. The insertion at
                   ' 60000 has no NAME and is listed by its id text. Z1 is missing because its
                   ' layer OTHER does not match CARPET*.
                   Assert.Equal(Sorted("BIG", "M1", "R1", "R1#001", "R1#002", "X9", IdAt(doc.Database, 60000)), Items(f.LB_Blocks))
                   ' Template layouts keep the template's order and are not sorted like the
                   ' blocks.
                   Assert.Equal({"A4", "A3", "A2"}, Items(f.LB_Layouts))
                   Dim item As New AcScriptObjects_CARPET_BlockToLayout
                   ' A second Main while the window is open brings up no new window; the same one
                   ' is still the only one.
                   Assert.True(item.Main(doc))
                   Assert.Same(f, Windows.Single)
                   f.Close()
                   ' Once the window is closed, Main makes a new window.
                   Assert.True(item.Main(doc))
                   Assert.NotSame(f, Windows.Single)
               End Sub)
    End Sub

    <Fact>
    Public Sub NeuLadenListsInsertionsByDisplayValueBothAttributeFiltersAndLayer()
        German(Sub()
                   Dim f = Window(OpenDrawing(Drawing()), "", "", "")
                   ' Tags and the layer filter are typed in lower or mixed case, so matching has
                   ' to ignore case: "carpet_*" still takes CARPET_A and CARPET_B.
                   f.TB_DisplayName.Text = "name"
                   f.TB_Filter1.Text = "typ"
                   f.TB_Filter2.Text = "Farbe"
                   f.TB_LayerFilter.Text = "carpet_*"
                   f.B_RefreshCurrent.PerformClick()
                   ' Z1 drops out by its layer. X9 drops out because it has no FARBE, which the
                   ' second filter asks for; the insertion without NAME still carries TYP and
                   ' FARBE, so it stays, keyed by its id.
                   Assert.Equal(Sorted("BIG", "M1", "R1", "R1#001", "R1#002", IdAt(Active, 60000)), Items(f.LB_Blocks))
                   Dim r1 = f.tBlockRefList("R1")
                   ' inserted at (1000, 2000), turned 0.3 with a dynamic angle of 0.5: measured in its own axes
                   Assert.Equal((1000.0, 4000.0, 2000.0, "rot", "cm"), (r1.BlRef.Position.X, r1.Length, r1.Width, r1.Color, CStr(r1.Units)))
                   ' Numbering follows insertion order: R1#001 is the second R1, placed at x
                   ' 20000.
                   Assert.Equal(20000.0, f.tBlockRefList("R1#001").BlRef.Position.X)
               End Sub)
    End Sub

    <Fact>
    Public Sub TemplateLayoutsLoadFromThePathBoxNeuLadenAndTheFileBrowser()
        German(Sub()
                   Dim f = Window(OpenDrawing(Drawing()))
                   ' With an empty template setting, no layouts are listed.
                   Assert.Empty(f.LB_Layouts.Items)
                   ' An upper-case ".DWG" extension is accepted as well.
                   Dim tpl = Template("VORLAGE.DWG")
                   f.TB_LayoutsPath.Text = tpl
                   ' Setting the path text is enough to load the layouts; no button is needed.
                   Assert.Equal({"A4", "A3", "A2"}, Items(f.LB_Layouts))
                   Dim db As New Database(False, True)
                   db.ReadDwgFile(tpl, IO.FileShare.Read, False, "")
                   ' The file is rewritten with a fourth layout, so B_ImportLayouts is shown to
                   ' read the file again rather than reuse the earlier list.
                   Sheet(db, "A5", 210, 148, VP(db, 190, 130, 0.02))
                   db.SaveAs(tpl, DwgVersion.Current)
                   f.B_ImportLayouts.PerformClick()
                   Assert.Equal({"A4", "A3", "A2", "A5"}, Items(f.LB_Layouts))
                   Dim other As New Database(True, False)
                   Sheet(other, "Quer", 420, 297, VP(other, 400, 250, 0.05))
                   Dim otherPath = Save(other, "QUER.DWG")
                   ' The file dialog is modal and PerformClick does not return until it closes, so
                   ' the answer is armed first; its timer ticks on the dialog's message loop,
                   ' types the path into the dialog's only plain DropDown combo box and accepts.
                   WhenDialog(Sub(dlg)
                                  dlg.Controls.OfType(Of ComboBox).Single(Function(c) c.GetType Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = otherPath
                                  CType(dlg.AcceptButton, Button).PerformClick()
                              End Sub)
                   f.B_FileBrowser.PerformClick()
                   Assert.Equal(otherPath, f.TB_LayoutsPath.Text)
                   Assert.Equal({"Quer"}, Items(f.LB_Layouts))
                   ' The paper width of the new file's layout shows that the grid was filled from
                   ' QUER.DWG.
                   Assert.Equal(420.0, Shown(f, "Quer").PaperWidth)
               End Sub)
    End Sub

    <Fact>
    Public Sub SelectingABlockShowsItAndSelectsTheSmallestLayoutThatHoldsIt()
        German(Sub()
                   Dim f = StandardWindow()
                   ' R1 is 4000 x 2000, which is 80 x 40 at 0.02. It fits both A4 (280 x 190) and
                   ' A3 (400 x 280), and A4 has less room left.
                   f.LB_Blocks.SelectedItem = "R1"
                   Assert.Same(f.tBlockRefList("R1"), f.PG_Carpet.SelectedObject)
                   Assert.Equal("A4", f.LB_Layouts.SelectedItem)
                   Assert.False(f.TB_NoFittingLayout.Visible)
                   f.LB_Blocks.SelectedItem = "M1"
                   ' M1 at 0.02 is 300 x 200, wider than A4's 280 but inside A3's 400 x 280.
                   Assert.Equal("A3", f.LB_Layouts.SelectedItem)
                   f.LB_Blocks.SelectedItem = "BIG"
                   ' BIG at 0.02 is 600 x 400, too big for A3. A2's 700 x 400 viewport would hold
                   ' it, but A2 is invalid, so nothing is selected and the no-fit note is shown.
                   Assert.Equal(-1, f.LB_Layouts.SelectedIndex)
                   Assert.True(f.TB_NoFittingLayout.Visible)
                   Assert.Contains("Kein passendes Layout", f.TB_NoFittingLayout.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub SelectingALayoutShowsItsDetails()
        German(Sub()
                   Dim f = StandardWindow()
                   Dim a3 = Shown(f, "A3")
                   ' A3 reports its 400 x 280 viewport, the larger one, not the 100 x 50 detail.
                   ' PaperScale 1/50 comes from the template's print scale 1:50.
                   Assert.Equal(("A3", 400.0, 280.0, 0.02, 420.0, 297.0, "mm", 1 / 50, True), (a3.Name, a3.Width, a3.Height, a3.VPScale, a3.PaperWidth, a3.PaperHeight, a3.PaperUnits, a3.PaperScale, a3.Valid))
                   ' Only the chosen viewport's frozen layers are listed; the detail's TEXT is
                   ' not.
                   Assert.Equal({"MASS"}, a3.Frozen)
                   Dim a2 = Shown(f, "A2")
                   ' A2 is invalid: its 700 wide viewport is wider than the 594 paper.
                   Assert.Equal(("A2", "inch", False), (a2.Name, a2.PaperUnits, a2.Valid))
               End Sub)
    End Sub

    <Fact>
    Public Sub LayoutErstellenEinzelnBuildsTheBlocksLayoutFromTheTemplateLayout()
        German(Sub()
                   Dim f = StandardWindow()
                   f.LB_Blocks.SelectedItem = "R1"
                   f.LB_Layouts.SelectedItem = "A3"
                   f.B_CreateLayout.PerformClick()
                   Dim first = Rec(Of DBDictionary)(Active.LayoutDictionaryId)("R1")
                   ' The paper size and the print scale denominator are copied from the template
                   ' layout.
                   Assert.Equal((New Point2d(420, 297), 50.0), (Paper(Active, "R1"), Rec(Of Layout)(first).CustomPrintScale.Denominator))
                   Assert.Equal("R1", LayoutManager.Current.CurrentLayout)
                   Dim vps = Viewports(Active, "R1")
                   ' Both template viewports are copied in their order: the main one, then the
                   ' detail.
                   Assert.Equal({400.0, 100.0}, vps.Select(Function(v) v.Width))
                   For Each v In vps
                       ' the block's centre (1000, 2000) moved by half the viewport's spare room, turned with the view
                       Dim dx = (v.Width / v.CustomScale - 4000) / 2, dy = (v.Height / v.CustomScale - 2000) / 2
                       ' Main viewport: 400/0.02 = 20000 and 280/0.02 = 14000, so dx = 8000 and dy
                       ' = 6000. The block's left edge then sits 8000 + 2000 = 10000 from the
                       ' target, which is half the view width, so the block lies in the view's
                       ' lower-left corner. Detail: 100/0.1 = 1000, so dx = -1500 and dy = -750.
                       Assert.Equal(1000 + dx * Math.Cos(0.8) - dy * Math.Sin(0.8), v.ViewTarget.X, 6)
                       Assert.Equal(2000 + dx * Math.Sin(0.8) + dy * Math.Cos(0.8), v.ViewTarget.Y, 6)
                       ' The twist is the negative of the insertion rotation plus the dynamic
                       ' angle, 0.3 + 0.5.
                       Assert.Equal(-(0.3 + 0.5), v.TwistAngle, 9)
                       Assert.Equal((True, Point2d.Origin), (v.Locked, v.ViewCenter))
                   Next
                   Assert.Equal({"MASS"}, Frozen(vps(0)))
                   ' The detail keeps its own TEXT and also gets MASS, frozen in the template
                   ' layout's chosen viewport, after it.
                   Assert.Equal({"TEXT", "MASS"}, Frozen(vps(1)))
                   ' CREATEVIEWPORTS is back at the 1 that Window set after the layout has been
                   ' built.
                   Assert.Equal(1, CInt(Cad.GetSystemVariable("CREATEVIEWPORTS")))
                   f.B_CreateLayout.PerformClick()
                   ' A second creation erases the old R1 layout, so only one R1 remains.
                   Assert.True(first.IsErased)
                   Assert.Single(LayoutNames(Active), "R1")
               End Sub)
    End Sub

    <Fact>
    Public Sub LayoutErstellenGesamtGivesEachBlockItsBestLayoutAndNamesTheOthers()
        German(Sub()
                   Dim f = StandardWindow()
                   Dim shownText = Said(Sub() f.B_CreateAllLayouts.PerformClick())
                   ' Every listed block except BIG gets a layout named by its list key, the
                   ' id-keyed one included; the drawing's own Model and Blatt1 are left as they
                   ' were.
                   Assert.Equal(Sorted(Items(f.LB_Blocks).Except({"BIG"}).ToArray), Sorted(LayoutNames(Active).Except({"Model", "Blatt1"}).ToArray))
                   ' Each block gets its own tightest layout: M1 gets A3's paper and R1#002 gets
                   ' A4's.
                   Assert.Equal((New Point2d(420, 297), New Point2d(297, 210)), (Paper(Active, "M1"), Paper(Active, "R1#002")))
                   Assert.Contains("Fehler beim Erstellen der Layouts für folgende Blöcke: BIG", shownText)
               End Sub)
    End Sub

    <Fact>
    Public Sub ZoomShowsTheSelectedBlockInModelSpace()
        German(Sub()
                   Dim f = StandardWindow()
                   Assert.Equal("Blatt1", LayoutManager.Current.CurrentLayout)
                   f.LB_Blocks.SelectedItem = "M1"
                   f.B_Zoom.PerformClick()
                   Dim v = Cad.DocumentManager.MdiActiveDocument.Editor.GetCurrentView
                   ' 15000 * 10 / 7 is 15000 / 0.7, so the block fills 70 % of the view's width
                   ' and its height likewise. The target is the insertion point (0, 30000, 0) and
                   ' the centre point is the origin.
                   Assert.Equal((15000 * 10 / 7, 10000 * 10 / 7, New Point3d(0, 30000, 0), Point2d.Origin), (v.Width, v.Height, v.Target, v.CenterPoint))
                   ' Zooming switches from the paper layout Blatt1 to Model.
                   Assert.Equal("Model", LayoutManager.Current.CurrentLayout)
                   f.LB_Blocks.SelectedIndex = -1
                   Assert.Contains("Kein Block ausgewählt", Said(Sub() f.B_Zoom.PerformClick()))
               End Sub)
    End Sub

    <Fact>
    Public Sub ZumLayoutMakesTheBlocksLayoutCurrent()
        German(Sub()
                   Dim f = StandardWindow()
                   f.LB_Blocks.SelectedItem = "X9"
                   ' Jumping goes only to an existing layout named by the block's key; without
                   ' one, it reports that and the current layout stays Blatt1.
                   Assert.Contains("Layout existiert für diesen Block noch nicht", Said(Sub() f.B_JumpToLayout.PerformClick()))
                   Assert.Equal("Blatt1", LayoutManager.Current.CurrentLayout)
                   ' The layout is made by hand, so the jump is shown to find any layout with the
                   ' key's name, not only one the window created.
                   LayoutManager.Current.CreateLayout("X9")
                   f.B_JumpToLayout.PerformClick()
                   Assert.Equal("X9", LayoutManager.Current.CurrentLayout)
               End Sub)
    End Sub

    <Fact>
    Public Sub DetailsShowsOrHidesBothGridsAndSetsTheWidth()
        German(Sub()
                   Dim f = Window(OpenDrawing(Drawing()))
                   f.CB_Details.Checked = True
                   ' The width follows the right edge of the last visible control: PG_Layout plus
                   ' 22 with details shown, B_ImportLayouts plus 18 without.
                   Assert.Equal((True, True, f.PG_Layout.Right + 22), (f.PG_Carpet.Visible, f.PG_Layout.Visible, f.Width))
                   f.CB_Details.Checked = False
                   Assert.Equal((False, False, f.B_ImportLayouts.Right + 18), (f.PG_Carpet.Visible, f.PG_Layout.Visible, f.Width))
               End Sub)
    End Sub

    <Fact>
    Public Sub ClosingSavesTheSettingsAndTheNextMainRestoresThem()
        German(Sub()
                   Dim doc = OpenDrawing(Drawing()), tpl = Template()
                   Dim f = Window(doc, "", "NAME", "")
                   f.TB_LayoutsPath.Text = tpl
                   f.TB_DisplayName.Text = "FARBE"
                   f.TB_LayerFilter.Text = "CARPET_B"
                   f.Close()
                   ' Reload reads the stored values back, so the check proves they were saved on
                   ' closing, not only held in memory.
                   Settings.Default.Reload()
                   With Settings.Default
                       Assert.Equal((tpl, "FARBE", "CARPET_B"), (.BlockToLayout___LayoutTemplateDWG, .BlockToLayout___AttNameForDisplay, .BlockToLayout___LayerFilter))
                   End With
                   Assert.True(New AcScriptObjects_CARPET_BlockToLayout().Main(doc))
                   f = Windows.Single
                   Assert.Equal((tpl, "FARBE", "CARPET_B"), (f.TB_LayoutsPath.Text, f.TB_DisplayName.Text, f.TB_LayerFilter.Text))
                   ' Only the CARPET_B insertions are listed, keyed by FARBE: blau at 20000, gelb
                   ' at 40000, and X9 at 80000, which has no FARBE and so is keyed by its id.
                   Assert.Equal(Sorted("blau", "gelb", IdAt(doc.Database, 80000)), Items(f.LB_Blocks))
                   Assert.Equal({"A4", "A3", "A2"}, Items(f.LB_Layouts))
               End Sub)
    End Sub

    ''' <summary>
    ''' fitsOnPaper: of the valid layouts whose viewport holds the block side by side at its scale,
    ''' the one with the least room left, the first on a tie; a block without size ("NoValues")
    ''' keeps the selection. (No fit: SelectingABlockShowsItAndSelectsTheSmallestLayoutThatHoldsIt.)
    ''' </summary>
    <Fact>
    Public Sub FitsOnPaperTakesTheTightestValidLayoutAndKeepsTheSelectionForABlockWithoutSize()
        German(Sub()
                   Dim db = Drawing()
                   ' LEER's block holds only a point, so its length and width come out 0.
                   Insert(db, Block(db, "LEER", 0, 0), 0, 90000, 0, 0, "CARPET_A", "NAME=LEER")
                   Dim tpl As New Database(True, False)
                   ' 90 x 45 would hold R1's 80 x 40 most tightly, but the viewport is wider than
                   ' the 85 paper, so the layout is invalid and skipped.
                   Sheet(tpl, "ENG_UNGUELTIG", 85, 85, VP(tpl, 90, 45, 0.02))
                   ' 45 x 90 would hold 80 x 40 only turned, which does not count.
                   Sheet(tpl, "HOCHKANT", 300, 300, VP(tpl, 45, 90, 0.02))
                   Sheet(tpl, "GLEICH_1", 300, 300, VP(tpl, 100, 50, 0.02))
                   Sheet(tpl, "GLEICH_2", 300, 300, VP(tpl, 100, 50, 0.02))
                   Sheet(tpl, "WEIT", 300, 300, VP(tpl, 200, 100, 0.02))
                   Dim f = Window(OpenDrawing(db), Save(tpl, "passend.dwg"))
                   f.LB_Blocks.SelectedItem = "R1"
                   ' The two 100 x 50 layouts tie with 20 x 10 spare, and the first wins over the
                   ' second and over WEIT's 200 x 100.
                   Assert.Equal("GLEICH_1", f.LB_Layouts.SelectedItem)
                   f.LB_Blocks.SelectedItem = "LEER"
                   Assert.Equal((0.0, 0.0), (f.tBlockRefList("LEER").Length, f.tBlockRefList("LEER").Width))
                   ' With no size, LEER leaves the earlier selection in place and shows no no-fit
                   ' note.
                   Assert.Equal(("GLEICH_1", False), (f.LB_Layouts.SelectedItem, f.TB_NoFittingLayout.Visible))
               End Sub)
    End Sub

    ''' <summary>readLayouts: the largest viewport inside the paper is the layout's; one outside the paper taken first makes it invalid, and so does none at all.</summary>
    <Fact>
    Public Sub ReadLayoutsTakesTheLargestViewportInsideThePaperAndJudgesValidity()
        German(Sub()
                   Dim tpl As New Database(True, False)
                   Sheet(tpl, "OHNE", 420, 297)
                   Sheet(tpl, "KLEIN_GROSS", 420, 297, VP(tpl, 100, 50, 0.1), VP(tpl, 200, 100, 0.05, "MASS"))
                   Sheet(tpl, "GROSS_KLEIN", 420, 297, VP(tpl, 200, 100, 0.05, "MASS"), VP(tpl, 100, 50, 0.1))
                   Sheet(tpl, "DANACH_AUSSEN", 420, 297, VP(tpl, 200, 100, 0.05, "MASS"), VP(tpl, 500, 300, 0.1))
                   Sheet(tpl, "ZUERST_AUSSEN", 420, 297, VP(tpl, 500, 300, 0.1, "TEXT"), VP(tpl, 200, 100, 0.05))
                   Sheet(tpl, "DANACH_OHNE", 420, 297)
                   Dim f = Window(OpenDrawing(Drawing()), Save(tpl, "viewports.dwg"))
                   ' Frozen.SingleOrDefault gives Nothing for a layout without frozen layers.
                   Dim read = Items(f.LB_Layouts).Select(Function(n) Shown(f, n)).Select(Function(l) (l.Width, l.VPScale, l.Frozen.SingleOrDefault, l.Valid))
                   ' In order: OHNE has no viewport and is invalid. The larger 200 x 100 is taken
                   ' whichever comes first. A 500 wide viewport outside the 420 paper after a
                   ' valid one is passed over. Taken first, it makes the layout invalid.
                   ' DANACH_OHNE shows the values are not carried over from the layout before it.
                   Assert.Equal({(0.0, 0.0, Nothing, False), (200.0, 0.05, "MASS", True), (200.0, 0.05, "MASS", True), (200.0, 0.05, "MASS", True), (500.0, 0.1, "TEXT", False), (0.0, 0.0, Nothing, False)}, read)
               End Sub)
    End Sub

    ''' <summary>generateCarpetList: repeats numbered past keys already taken, blank values keyed by id, the tag "Unbekannt" without a display attribute.</summary>
    <Fact>
    Public Sub GenerateCarpetListNumbersRepeatsAndFallsBackToTheId()
        German(Sub()
                   Dim db As New Database(True, False)
                   Dim t = Block(db, "T", 400, 200)
                   Dim ids As New List(Of String)
                   For Each a In {"NAME=K", "NAME=K", "NAME=K#001", "NAME=  ", "UNBEKANNT=U7"}
                       ' Each insertion gets its own x and one attribute; its id text is kept for
                       ' the expected keys.
                       ids.Add(Insert(db, t, ids.Count * 1000, 0, 0, 0, "0", a).ObjectId.OldId.ToString)
                   Next
                   Dim f = Window(OpenDrawing(db), "", "name", "")
                   ' The second K takes K#001. The real K#001 then finds that key taken and
                   ' becomes K#001#001. The blank "  " value and the insertion without NAME are
                   ' keyed by id.
                   Assert.Equal(Sorted("K", "K#001", "K#001#001", ids(3), ids(4)), Items(f.LB_Blocks))
                   f.TB_DisplayName.Text = ""
                   f.B_RefreshCurrent.PerformClick()
                   ' With no display tag, every insertion is keyed by id except the one with an
                   ' UNBEKANNT attribute, which shows its value U7.
                   Assert.Equal(Sorted(ids(0), ids(1), ids(2), ids(3), "U7"), Items(f.LB_Blocks))
               End Sub)
    End Sub

    ''' <summary>The template path: another file type refused, a missing file and an unreadable one leave no layouts.</summary>
    <Fact>
    Public Sub TemplatePathRefusesOtherTypesAndListsNothingForMissingOrUnreadableFiles()
        German(Sub()
                   Dim f = StandardWindow()
                   Dim txt = IO.Path.Combine(Folder, "vorlage.txt"), bad = IO.Path.Combine(Folder, "kaputt.dwg")
                   ' Both files hold plain text, so neither is a drawing.
                   IO.File.WriteAllText(txt, "A4")
                   IO.File.WriteAllText(bad, "A4")
                   ' A non-DWG extension is refused with a message and the layout list is emptied.
                   Assert.Contains("Falscher Datei-Typ", Said(Sub() f.TB_LayoutsPath.Text = txt))
                   Assert.Empty(f.LB_Layouts.Items)
                   f.TB_LayoutsPath.Text = Template()
                   ' A missing file silently empties the list.
                   Assert.Equal("", Said(Sub() f.TB_LayoutsPath.Text = IO.Path.Combine(Folder, "fehlt.dwg")))
                   Assert.Empty(f.LB_Layouts.Items)
                   Dim shownText = Said(Sub() f.TB_LayoutsPath.Text = bad)
                   ' An unreadable DWG gives two messages: the import error and the note that no
                   ' layouts were found.
                   Assert.Contains("Fehler beim Importieren der Layouts", shownText)
                   Assert.Contains("Keine Layouts in '" & bad & "' gefunden", shownText)
                   Assert.Empty(f.LB_Layouts.Items)
               End Sub)
    End Sub

    ''' <summary>Creating without a selection, for a block erased since the list was made, from a template layout gone from the file, and without layouts: reported, nothing made, the drawing still the one worked on.</summary>
    <Fact>
    Public Sub CreatingReportsWhatIsMissingOrFailedAndRestoresCreateViewports()
        German(Sub()
                   Dim f = StandardWindow()
                   Assert.Contains("Kein Block oder Vorgabe-Layout ausgewählt", Said(Sub() f.B_CreateLayout.PerformClick()))
                   f.LB_Blocks.SelectedItem = "R1"
                   ' The reference is erased after the list was made, so creation must fail on the
                   ' stale entry.
                   f.tBlockRefList("R1").BlRef.Erase()
                   Assert.Contains("Fehler beim Erstellen des Layouts 'R1'", Said(Sub() f.B_CreateLayout.PerformClick()))
                   ' The failed creation leaves no R1 layout behind, and CREATEVIEWPORTS is still
                   ' restored to 1.
                   Assert.Equal({"Model", "Blatt1"}, LayoutNames(Active))
                   Assert.Equal(1, CInt(Cad.GetSystemVariable("CREATEVIEWPORTS")))
                   f.LB_Blocks.SelectedItem = "M1"
                   ' M1 is built from A3, the layout its selection picks.
                   f.B_CreateLayout.PerformClick()
                   Dim tpl As New Database(True, False)
                   Sheet(tpl, "A4", 297, 210)
                   ' This overwrites the same vorlage.dwg in Folder that the window's list came
                   ' from, now with only an A4 and no A3, while the list still shows A3.
                   Save(tpl, "vorlage.dwg")
                   f.LB_Blocks.SelectedItem = "R1#001"
                   f.LB_Layouts.SelectedItem = "A3"
                   Assert.Contains("Fehler beim Erstellen des Layouts 'R1#001'", Said(Sub() f.B_CreateLayout.PerformClick()))
                   f.LB_Blocks.SelectedItem = "M1"
                   f.B_Zoom.PerformClick()
                   f.B_JumpToLayout.PerformClick()
                   ' After the failures, zoom and jump still work on the same drawing and reach
                   ' the M1 layout made earlier.
                   Assert.Equal("M1", LayoutManager.Current.CurrentLayout)
                   f.TB_LayoutsPath.Text = ""
                   ' An empty path leaves no layouts, so creating all is refused with a message.
                   Assert.Contains("Keine Blöcke oder Layouts gefunden", Said(Sub() f.B_CreateAllLayouts.PerformClick()))
               End Sub)
    End Sub

End Class
