Imports System.Drawing
Imports Bricscad.ApplicationServices
Imports OfficeOpenXml
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.CBox
Imports TORTERIO.CBox.AcScriptObjects_CARPET_CarpetToCart
Imports D = TORTERIOCBox.Tests.CarpetDrawing

''' <summary>Carpet to cart as the program runs it (Main, then the window), then the rules the jobs rest on.</summary>
Public Class CarpetToCartTests
    Implements IDisposable

    ''' <summary>
    ''' Colours the assertions compare against: Red marks a carpet on no cart in the carpet list,
    ''' Mate the grid rows sharing the clicked cart, and Picked the row of the clicked carpet.
    ''' </summary>
    Private Shared ReadOnly Red As Color = Color.FromArgb(255, 128, 128)
    Private Shared ReadOnly Mate As Color = Color.FromArgb(255, 242, 204)
    Private Shared ReadOnly Picked As Color = Color.FromArgb(252, 228, 214)

    ''' <summary>
    ''' Cart 1 (area 0.5) with a line to P1, P2 and an empty vertex (20, 10); cart 2 with a line to P3;
    ''' cart 3 (area 0.3) without a line; P4 and P5 on no cart.
    ''' </summary>
    Private Shared Function Yard() As D
        ' Roll starts sit at x + 0.5, so P1 at (10, 0) starts at (10.5, 0), the vertex after cart
        ' 1's base point, and P2 at (10.5, 5). No vertex reaches P4 at (10.5, 30) or P5 at (10.5,
        ' 35). Areas carry a decimal comma.
        Return New D().Cart("1", 1, 0, "0,5").Cart("2", 1, 20, "5").Cart("3", 1, 40, "0,3").
            Carpet("P1", 10, 0, "Velours", "20").Carpet("P2", 10, 5, "Schlinge", "30").Carpet("P3", 10, 20, "Velours", "10").
            Carpet("P4", 10, 30, "Velours", "10").Carpet("P5", 10, 35, "Schlinge", "30").
            Line(1, 0, 10.5, 0, 10.5, 5, 20, 10).Line(1, 20, 10.5, 20)
    End Function

    Private Shared Function Thickness() As String
        ' The Velours thickness is text with a unit and a decimal comma, while the Schlinge one is
        ' a plain number, so both cell forms get read.
        Return D.Table({"Teppichart", "Dicke"}, {"Velours", "8,5 mm"}, {"Schlinge", 12})
    End Function

    ''' <summary>
    ''' Looked up on each use rather than kept, so after a window is closed and Main runs again the
    ''' tests reach the new window.
    ''' </summary>
    Private Shared ReadOnly Property W As F_CARPET_CarpetToCart
        Get
            Return D.Window()
        End Get
    End Property

    Private Shared Function Carpets() As Dictionary(Of String, Color)
        ' Keyed by item text, so listed carpet positions must be unique; each value is the item's
        ' background colour.
        Return W.LSTV_Carpets.Items.Cast(Of ListViewItem).ToDictionary(Function(i) i.Text, Function(i) i.BackColor)
    End Function

    ''' <summary>Cart number and position on the cart written into each carpet block, by its position attribute.</summary>
    Private Shared Function OnCart() As Dictionary(Of String, String)
        ' The Carpet helper writes an empty cart number and position, so a carpet the program
        ' never placed shows as "/".
        Return D.Entities(Of BlockReference).Where(Function(b) b.Name.StartsWith("TEPPICH")).Select(AddressOf D.Attributes).
            ToDictionary(Function(a) a("POS"), Function(a) a("WAGENNR") & "/" & a("WAGENPOS"))
    End Function

    Private Shared Function Lines() As String()
        Return W.LB_Lines.Items.Cast(Of String).ToArray
    End Function

    ''' <summary>The grid row of a carpet, found by its position in column 5.</summary>
    Private Shared Function Row(pos As String) As DataGridViewRow
        ' Column 5 holds POS, as the headers asserted in ThicknessTableFillsTheGridPerCart show.
        ' Single fails if the carpet has no row or more than one.
        Return W.DGV_Result.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells(5).Value) = pos)
    End Function

    Private Shared Function Sums() As List(Of DataGridViewRow)
        ' Sum rows are told apart by the text "Summe: " in column 3, one after each cart's
        ' carpets.
        Return W.DGV_Result.Rows.Cast(Of DataGridViewRow).Where(Function(r) CStr(r.Cells(3).Value) = "Summe: ").ToList
    End Function

    Private Shared Sub AssertView(x As Double, y As Double, width As Double, height As Double)
        Dim view = Application.DocumentManager.MdiActiveDocument.Editor.GetCurrentView
        ' The target must match exactly, while width and height are compared to six decimals
        ' because values such as 4 / 0.7 are not exact.
        Assert.Equal(New Point3d(x, y, 0), view.Target)
        Assert.Equal(width, view.Width, 6)
        Assert.Equal(height, view.Height, 6)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit makes a new class instance per test and disposes it afterwards, so this closes any
        ' window a test left open before the next test starts.
        UI.Run(Sub() D.Window()?.Close())
    End Sub

    <Fact>
    Public Sub MainReadsCartsLinesAndCarpetsAndWritesTheCartAttributes()
        UI.Run(Sub()
                   ' Cart 4's line also reaches P2; a second cart with ID 2 has a line to P4; a line starts on no cart.
                   Dim u = D.Start(Yard().Cart("4", 1, 60, "5").Line(1, 60, 10.5, 5).Cart("2", 1, 80, "5").Line(1, 80, 10.5, 30).Line(30, 30, 40, 30))
                   ' Carts with a line come first, and cart 3, having none, is listed last with
                   ' "(leer)". The second cart with ID 2 adds no entry, and the line starting at
                   ' (30, 30) belongs to no cart.
                   Assert.Equal({"1", "2", "4", "3 (leer)"}, Lines)
                   Dim list = Carpets()
                   Assert.Equal({"P1", "P2", "P3", "P4", "P5"}, list.Keys)
                   ' P2 is reached by the lines of cart 1 and cart 4 and turns orange. P4 stays
                   ' red even though the duplicate cart 2's line ends at its roll start.
                   Assert.Equal({W.LSTV_Carpets.BackColor, Color.Orange, W.LSTV_Carpets.BackColor, Red, Red}, list.Values)
                   ' (20, 10), the last vertex of cart 1's line, has no roll start on it.
                   Assert.Equal({New Point3d(20, 10, 0)}, W.LB_EmptyVerts.Items.Cast(Of Point3d))
                   ' The cart position is the index of the vertex holding the roll start, vertex 0
                   ' being the cart, so P1 on vertex 1 of cart 1's line gives "1/1". P2 is left
                   ' out since it sits on two carts.
                   Assert.Equal({"1/1", "2/1", "/", "/"}, {"P1", "P3", "P4", "P5"}.Select(Function(p) OnCart()(p)))
                   Assert.Contains("Fehler: Mehrere Wagen/Linien mit Wagen ID '2'", u.Output)
                   Assert.Equal({"Wagen zu Teppich Verbindungen ... offensichtlich Strukturfehler, ein Teppich auf mehreren Wagen" & vbNewLine & "Keys: P2,"}, u.Boxes)
               End Sub)
    End Sub

    <Fact>
    Public Sub ThicknessTableFillsTheGridPerCart()
        UI.Run(Sub()
                   D.Start(Yard())
                   ' Start was given an empty table path, so the no-reference-data notice shows.
                   Assert.True(W.TB_NoRefData.Visible)
                   ' The dialog answer is a table whose first header is "Art", not "Teppichart",
                   ' so the import is refused and the path box stays empty.
                   Dim u As New User With {.FileName = D.Table({"Art", "Dicke"}, {"Velours", 3})}
                   u.Click(W.B_BrowseImport)
                   Assert.Equal("", W.TXT_SheetPath.Text)
                   Assert.Contains("Selected Excel-File does not match the structure needed (Columns: Teppichart,Dicke)", u.Output)
                   Dim table = Thickness()
                   u.FileName = table
                   u.Click(W.B_BrowseImport)
                   Assert.Equal(table, W.TXT_SheetPath.Text)
                   Assert.False(W.TB_NoRefData.Visible)
                   Assert.Equal({"Rollenlänge (m)", "Teppich", "Kern (cm)", "Durchmesser (m)", "Fläche (m²)", "POS", "TYP", "LAENGE", "WAGENNR", "WAGENPOS", "RSP"},
                                W.DGV_Result.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.HeaderText))
                   ' Five rows: P1, P2 and cart 1's sum, then P3 and cart 2's sum. P4 and P5 are
                   ' on no cart and get no row.
                   Assert.Equal(5, W.DGV_Result.Rows.Count)
                   Dim p2 = Row("P2").Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value).ToArray
                   ' Start set the invariant culture, so length and core show a decimal point and
                   ' two places. The core 10 is the Cart helper's default.
                   Assert.Equal({"30.00", "Schlinge", "10.00"}, p2.Take(3))
                   ' Diameter(30, 12, 10): 30 · 12 / 1000 = 0.36 plus the core term 10² · 3.14 /
                   ' 40000 = 0.00785, times 4 / 3.14 gives 0.4686, whose root is 0.685. The grid
                   ' holds it at two decimals.
                   Assert.Equal(Math.Round(D.Diameter(30, 12, 10), 2, MidpointRounding.AwayFromZero), CDbl(p2(3)))
                   ' Footprint(30, 12, 10) is 0.685² = 0.469225, rounded to 0.469. It is compared
                   ' without conversion, so the cell holds a number, not text.
                   Assert.Equal(D.Footprint(30, 12, 10), p2(4))
                   ' The columns after the computed ones mirror the block's attributes, including
                   ' cart 1 and position 2 written by Main.
                   Assert.Equal({"P2", "Schlinge", "30", "1", "2", "RSP"}, p2.Skip(5))
                   ' Cart 1 gives P1 0.227 + P2 0.469 = 0.696; cart 2 gives P3 alone, 0.118.
                   Assert.Equal({D.Footprint(20, 8.5, 10) + D.Footprint(30, 12, 10), D.Footprint(10, 8.5, 10)}, Sums.Select(Function(r) CDbl(r.Cells(4).Value)))
                   Assert.All(Sums, Sub(r) Assert.True(r.DefaultCellStyle.Font.Bold))
                   ' A table of another structure typed into the path box: refused, the lists stay.
                   W.TXT_SheetPath.Text = D.Table({"Teppichart", "Breite"}, {"Velours", 3})
                   ' Setting the path box text alone reloads here. The refused table clears the
                   ' grid, but the cart and carpet lists keep what the drawing gave.
                   Assert.True(W.TB_NoRefData.Visible)
                   Assert.Equal(0, W.DGV_Result.Rows.Count)
                   Assert.Equal({"1", "2", "3 (leer)"}, Lines)
                   Assert.Equal(5, W.LSTV_Carpets.Items.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub ExportWritesTheGridIntoTeppichWagenSheets()
        UI.Run(Sub()
                   D.Start(Yard(), Thickness())
                   Dim u As New User
                   ' A path ending in .xls is refused with the message below and no file is
                   ' written. Appending "x" then makes an .xlsx name.
                   W.TXT_ExportPath.Text = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N") & ".xls")
                   u.Click(W.B_Export)
                   Assert.Contains("No filename defined for export (or invalid filename, has to be of type '.XLSX'), function canceled", u.Output)
                   Assert.False(IO.File.Exists(W.TXT_ExportPath.Text))
                   Dim file = W.TXT_ExportPath.Text & "x"
                   u.FileName = file
                   u.Click(W.B_BrowseExport)
                   Assert.Equal(file, W.TXT_ExportPath.Text)
                   ' Two exports without overwrite: the second does not replace the first sheet
                   ' but adds TeppichWagen(1), as asserted below.
                   u.Click(W.B_Export)
                   u.Click(W.B_Export)
                   ' Thinner Velours: the replaced sheet holds the new grid.
                   W.TXT_SheetPath.Text = D.Table({"Teppichart", "Dicke"}, {"Velours", 3}, {"Schlinge", 12})
                   ' With overwrite on, the third export replaces the sheet TeppichWagen and
                   ' leaves TeppichWagen(1) with the older values.
                   W.Check_Overwrite.Checked = True
                   u.Click(W.B_Export)
                   Using p As New ExcelPackage(New IO.FileInfo(file))
                       Assert.Equal({"TeppichWagen", "TeppichWagen(1)"}, p.Workbook.Worksheets.Select(Function(s) s.Name).OrderBy(Function(n) n))
                       Dim sheet = p.Workbook.Worksheets("TeppichWagen")
                       ' One header row plus every grid row, and one sheet column per grid column.
                       Assert.Equal(New Integer() {W.DGV_Result.Rows.Count + 1, W.DGV_Result.Columns.Count}, {sheet.Dimension.End.Row, sheet.Dimension.End.Column})
                       ' Row 2 is P1 (Velours in column 2), row 4 is cart 1's sum label and row 5
                       ' is P3 (POS in column 6), matching the grid order.
                       Assert.Equal({"Rollenlänge (m)", "Velours", "Summe: ", "P3"}, {sheet.Cells(1, 1).Value, sheet.Cells(2, 2).Value, sheet.Cells(4, 4).Value, sheet.Cells(5, 6).Value})
                       ' With Velours at 3 mm, P1 shrinks to Footprint(20, 3, 10) = 0.294²,
                       ' rounded to 0.086, so the new sum is 0.086 + 0.469 = 0.555. The earlier
                       ' sheet keeps 0.227 + 0.469 = 0.696.
                       Assert.Equal(D.Footprint(20, 3, 10) + D.Footprint(30, 12, 10), CDbl(sheet.Cells(4, 5).Value))
                       Assert.Equal(D.Footprint(20, 8.5, 10) + D.Footprint(30, 12, 10), CDbl(p.Workbook.Worksheets("TeppichWagen(1)").Cells(4, 5).Value))
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub DrawLineRunsFromTheCartThroughThePickedCarpets()
        UI.Run(Sub()
                   D.Start(Yard(), Thickness())
                   Dim u As New User
                   ' Cart 3, then P1 (on cart 1), P4, P5 (too big for what is left of 0.3 m²), then an empty pick.
                   u.Click(W.B_DrawLine, "1,40", "12,0", "12,30", "12,35", "")
                   ' p4: 0.085 + 0.00785 = 0.09285, times 4 / 3.14 gives 0.11828, root 0.344,
                   ' squared and rounded 0.118. That leaves 0.3 − 0.118 = 0.182 free, less than
                   ' p5's 0.469.
                   Dim p4 = D.Footprint(10, 8.5, 10), p5 = D.Footprint(30, 12, 10)
                   Assert.Contains("Teppichblock liegt bereits auf einem Wagen", u.Output)
                   Assert.Contains("Kumulierte Fläche: " & p4.ToString("0.000") & "m2", u.Output)
                   Assert.Contains("Teppich passt nicht mehr auf Wagen. " & (0.3 - p4).ToString("0.000") & "m2 Frei, Teppich: " & p5.ToString("0.000") & "m2", u.Output)
                   Dim cartLines = D.Entities(Of Polyline)("WAGENLINIE")
                   ' The new line runs only from cart 3's base point to P4's roll start. P1 was
                   ' refused as already on a cart and P5 as too big.
                   Assert.Equal({New Point3d(1, 40, 0), New Point3d(10.5, 30, 0)}, D.Vertices(cartLines.Last))
                   Assert.Equal({"1", "2", "3"}, Lines)
                   Assert.Equal("3/1", OnCart()("P4"))
                   ' Picking cart 3 and ending at once draws nothing, so three lines remain: cart
                   ' 1's, cart 2's and the new one of cart 3.
                   u.Click(W.B_DrawLine, "1,40", "")
                   Assert.Equal(3, D.Entities(Of Polyline)("WAGENLINIE").Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub InsertBlockPutsACartWithItsAttributesAtThePickedPoint()
        UI.Run(Sub()
                   D.Start(Yard())
                   Dim u As New User
                   u.Click(W.B_InsertBlock, "30,50")
                   ' An empty pick inserts nothing, leaving the three yard carts plus the one at
                   ' (30, 50).
                   u.Click(W.B_InsertBlock, "")
                   Dim carts = D.Entities(Of BlockReference)("WAGEN")
                   Assert.Equal(4, carts.Count)
                   Assert.Equal({"WAGEN", "(30,50,0)"}, {carts.Last.Name, carts.Last.Position.ToString})
                   Assert.Equal({"ID", "FLAECHE", "KERN"}, D.Attributes(carts.Last).Keys)
               End Sub)
    End Sub

    <Fact>
    Public Sub RotateCarpetTurnsItHalfWayAndMovesItsVertex()
        UI.Run(Sub()
                   D.Start(Yard())
                   Dim u As New User
                   ' Picks inside P1's and P2's rectangles (x 10 to 14), then an empty pick to
                   ' stop.
                   u.Click(W.B_RotateCarpet, "12,0", "12,5", "")
                   For Each pos In {"P1", "P2"}
                       Dim angle = D.CarpetRef(pos).DynamicBlockReferencePropertyCollection.Cast(Of DynamicBlockReferenceProperty).Single.Value
                       ' The block's single dynamic property is the angle Winkel, which must read
                       ' π after the half turn.
                       Assert.Equal(Math.PI, CDbl(angle))
                   Next
                   ' Turning the roll start offset (0.5, 0) by π round the insertion point (10, y)
                   ' moves it to (9.5, y). The vertices at P1 and P2 follow, while the cart's base
                   ' point and the empty vertex stay.
                   Assert.Equal({New Point3d(1, 0, 0), New Point3d(9.5, 0, 0), New Point3d(9.5, 5, 0), New Point3d(20, 10, 0)},
                                D.Vertices(D.Entities(Of Polyline)("WAGENLINIE").First))
                   u.Click(W.B_Refresh)
                   ' The moved vertex still meets P2's roll start, so after refresh P2 is not
                   ' marked as on no cart.
                   Assert.Equal(W.LSTV_Carpets.BackColor, Carpets()("P2"))
               End Sub)
    End Sub

    <Fact>
    Public Sub HatchButtonsMarkCarpetsOnNoCartAndOnSeveralCarts()
        UI.Run(Sub()
                   ' Cart 4's line to (10.5, 5) puts P2 on two carts.
                   D.Start(Yard().Cart("4", 1, 60, "5").Line(1, 60, 10.5, 5))
                   ' The marks follow their carpet's rotation: P4 and P5 (on no cart) turned by 1, P2 (on two carts) not.
                   D.CarpetRef("P4").Rotation = 1
                   D.CarpetRef("P5").Rotation = 1
                   Dim u As New User
                   u.Click(W.B_HatchReload)
                   ' Reloading twice still yields one mark per carpet, so a reload replaces
                   ' earlier marks rather than adding to them.
                   u.Click(W.B_HatchReload)
                   ' Each mark's pattern angle is its carpet's rotation plus π/4: 1 + π/4 for P4
                   ' and P5, and π/4 for the unrotated P2.
                   Assert.Equal({1 + Math.PI / 4, 1 + Math.PI / 4}, D.Entities(Of Hatch)("WARN_FEHLT").Select(Function(h) h.PatternAngle))
                   Assert.Equal({Math.PI / 4}, D.Entities(Of Hatch)("WARN_DOPPELT").Select(Function(h) h.PatternAngle))
                   u.Click(W.B_DeleteHatch)
                   Assert.Empty(D.Entities(Of Hatch)("WARN_FEHLT"))
                   Assert.Empty(D.Entities(Of Hatch)("WARN_DOPPELT"))
               End Sub)
    End Sub

    <Fact>
    Public Sub ZoomToCarpetCartLineEmptyCartAndEmptyVertex()
        UI.Run(Sub()
                   D.Start(Yard())
                   Dim u As New User
                   u.Click(W.B_ZoomCarp)
                   u.Click(W.B_ZoomLine)
                   u.Click(W.B_ZoomPt)
                   ' With nothing selected, each zoom shows a message box; the point zoom also
                   ' writes to the command line.
                   Assert.Equal({"Kein gültiger Teppich gewählt. Funktion abgebrochen", "Kein gültiger Wagen gewählt. Funktion abgebrochen", "Kein gültiger Punkt gewählt. Funktion abgebrochen"}, u.Boxes)
                   Assert.Contains("No valid point selected, function canceled", u.Output)
                   W.LSTV_Carpets.Items(0).Selected = True
                   u.Click(W.B_ZoomCarp)
                   ' P1's rectangle spans x 10 to 14 and y −0.5 to 0.5, so the view centres on
                   ' (12, 0) and shows 4 by 1, each divided by 0.7.
                   AssertView(12, 0, 4 / 0.7, 1 / 0.7)
                   W.LB_Lines.SelectedItem = "1"
                   u.Click(W.B_ZoomLine)
                   ' A cart zoom frames the 2 × 2 cart square round its base point, here (1, 0).
                   AssertView(1, 0, 2, 2)
                   W.LB_Lines.SelectedItem = "3 (leer)"
                   u.Click(W.B_ZoomLine)
                   ' A cart listed as "(leer)" is framed the same way, at its own base point (1,
                   ' 40).
                   AssertView(1, 40, 2, 2)
                   W.LB_EmptyVerts.SelectedIndex = 0
                   u.Click(W.B_ZoomPt)
                   ' An empty vertex gets a 2 × 2 view centred on it.
                   AssertView(20, 10, 2, 2)
               End Sub)
    End Sub

    <Fact>
    Public Sub ClickingACartOrACarpetMarksItsCarpetsAndRows()
        UI.Run(Sub()
                   D.Start(Yard(), Thickness())
                   Dim u As New User
                   u.ClickOn(W.LB_Lines, Sub() W.LB_Lines.SelectedIndex = 0)
                   ' Clicking cart 1 highlights its carpets P1 and P2 in the list and gives their
                   ' grid rows the Mate colour; P3, on cart 2, stays white.
                   Assert.Equal({"P1", "P2"}, Carpets.Where(Function(c) c.Value = Color.LightSteelBlue).Select(Function(c) c.Key))
                   Assert.Equal({Mate, Mate, Color.White}, {"P1", "P2", "P3"}.Select(Function(p) Row(p).DefaultCellStyle.BackColor))
                   ' Each row keeps its own text colour: P2 passes cart 1's area.
                   Assert.Equal({Color.Empty, Color.Red, Color.Empty}, {"P1", "P2", "P3"}.Select(Function(p) Row(p).DefaultCellStyle.ForeColor))
                   ' Clicking P2 in the carpet list selects its cart 1 in the cart list.
                   u.ClickOn(W.LSTV_Carpets, Sub() W.LSTV_Carpets.Items(1).Selected = True)
                   Assert.Equal("1", W.LB_Lines.SelectedItem)
                   Assert.Equal({Mate, Picked, Color.White}, {"P1", "P2", "P3"}.Select(Function(p) Row(p).DefaultCellStyle.BackColor))
                   ' Text colours are kept through the selection: P1 + P2 = 0.227 + 0.469 = 0.696
                   ' passes cart 1's 0.5 m², so P2 stays red.
                   Assert.Equal({Color.Empty, Color.Red, Color.Empty}, {"P1", "P2", "P3"}.Select(Function(p) Row(p).DefaultCellStyle.ForeColor))
                   u.ClickOn(W.LSTV_Carpets, Sub() W.LSTV_Carpets.Items(2).Selected = True)
                   Assert.Equal("2", W.LB_Lines.SelectedItem)
                   Assert.Equal({Color.White, Color.White, Picked}, {"P1", "P2", "P3"}.Select(Function(p) Row(p).DefaultCellStyle.BackColor))
                   ' After a carpet click, no list item keeps the highlight a cart click sets.
                   Assert.Empty(Carpets.Where(Function(c) c.Value = Color.LightSteelBlue))
               End Sub)
    End Sub

    <Fact>
    Public Sub CheckboxesFilterTheCarpetList()
        UI.Run(Sub()
                   D.Start(Yard())
                   ' Unchecking "not in cart" leaves only the carpets placed on a cart; unchecking
                   ' both boxes empties the list.
                   W.CHK_CarpNotInCart.Checked = False
                   Assert.Equal({"P1", "P2", "P3"}, Carpets.Keys)
                   W.CHK_CarpInCart.Checked = False
                   Assert.Empty(Carpets)
                   W.CHK_CarpNotInCart.Checked = True
                   Assert.Equal({"P4", "P5"}, Carpets.Keys)
                   ' Carpets on no cart get their red again when listed anew.
                   Assert.All(Carpets.Values, Sub(c) Assert.Equal(Red, c))
                   W.CHK_CarpInCart.Checked = True
                   Assert.Equal({"P1", "P2", "P3", "P4", "P5"}, Carpets.Keys)
               End Sub)
    End Sub

    <Fact>
    Public Sub SettingsGridSavesNamesAndRefusesForbiddenCharacters()
        UI.Run(Sub()
                   D.Start(Yard())
                   Dim u As New User
                   u.TypeSetting(W.PG_Settings, "Wagen-Linienzug Layername", "LINIEN")
                   ' The semicolon is among the forbidden characters, so this value is refused
                   ' with a box and the setting keeps LINIEN.
                   u.TypeSetting(W.PG_Settings, "Wagen-Linienzug Layername", "LINIEN;WAGENLINIE")
                   Assert.Equal({"Ungültige Zeichen in Layername (nicht erlaubt: \/|:;*""'=?<>)"}, u.Boxes)
                   Assert.Equal("LINIEN", AppSettings.getSharedInstance.CartLine_Layername)
                   ' Reload reads the stored settings back, so the accepted name must have been
                   ' persisted, not only held in the shared instance.
                   Global.TORTERIO.CBox.My.MySettings.Default.Reload()
                   Assert.Equal("LINIEN", Global.TORTERIO.CBox.My.MySettings.Default.CarpetToCart___CartLineLayerName)
                   u.Click(W.B_Refresh)
                   ' No polyline lies on layer LINIEN, so after refresh every cart is listed as
                   ' empty.
                   Assert.Equal({"1 (leer)", "2 (leer)", "3 (leer)"}, Lines)
               End Sub)
    End Sub

    <Fact>
    Public Sub ClosingSavesThePathsAndTheNextOpenRestoresThem()
        UI.Run(Sub()
                   D.Start(Yard())
                   Dim doc = Application.DocumentManager.MdiActiveDocument
                   Dim table = Thickness()
                   W.TXT_SheetPath.Text = table
                   W.TXT_ExportPath.Text = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N") & ".xlsx")
                   Dim export = W.TXT_ExportPath.Text
                   Dim u As New User
                   u.Click(W.B_Export)
                   ' Closing stores both paths; the Reload and the second Main must bring them
                   ' back.
                   W.Close()
                   Global.TORTERIO.CBox.My.MySettings.Default.Reload()
                   u.Do(Sub() Call New AcScriptObjects_CARPET_CarpetToCart().Main(doc))
                   Assert.Equal({table, export}, {W.TXT_SheetPath.Text, W.TXT_ExportPath.Text})
                   ' The restored thickness table fills the grid again with the yard's five rows.
                   Assert.Equal(5, W.DGV_Result.Rows.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub MarkPointDrawsRedCirclesReplacingEarlierMarkers()
        UI.Run(Sub()
                   ' An empty drawing is enough here. Each markPoint call gets its own
                   ' transaction, committed before the next call.
                   Dim db = New D().Open().Database
                   For Each points In {New Point3d() {New Point3d(1, 2, 0), New Point3d(3, 4, 0)}, New Point3d() {New Point3d(5, 6, 0)}}
                       Dim tr = db.TransactionManager.StartTransaction
                       Assert.True(markPoint(points.ToList, tr))
                       tr.Commit()
                   Next
                   Dim circles = D.Entities(Of Circle)("Punkt_Markierungen")
                   ' Only the second call's single point remains, as a circle of radius 1, so each
                   ' call removes the markers of the call before.
                   Assert.Equal({"(5,6,0) 1"}, circles.Select(Function(c) c.Center.ToString & " " & c.Radius))
                   Dim layers = CType(db.LayerTableId.GetObject(OpenMode.ForRead), LayerTable)
                   ' Colour index 1 is red in the standard index palette.
                   Assert.Equal(1, CType(layers("Punkt_Markierungen").GetObject(OpenMode.ForRead), LayerTableRecord).Color.ColorIndex)
               End Sub)
    End Sub

    ' ---- the rules the jobs rest on ----

    <Fact>
    Public Sub ExtractSheetReadsTypesUpToTheFirstGapAndRefusesOtherTables()
        UI.Run(Sub() ExtractSheetRules())
    End Sub

    Private Shared Sub ExtractSheetRules()
        ' Header names match regardless of case. Reading stops at Kugel, whose thickness is empty,
        ' so Sisal after it is never read.
        Dim read = extractSheet(D.Table({"teppichart", "DICKE"}, {"Velours", "8,5 mm"}, {"Schlinge", "-12"}, {"Kugel", ""}, {"Sisal", 4}))
        ' "8,5 mm" loses its unit and "-12" its sign.
        Assert.Equal({"Velours=8,5", "Schlinge=12"}, read.Select(Function(kv) kv.Key & "=" & kv.Value))
        ' Taken after the successful read, so the messages shown at the end are only those of the
        ' four refused tables.
        Dim last = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
        ' Refused are a second column not named Dicke, a type listed twice, a header without rows
        ' and a sheet without any cells.
        Assert.Null(extractSheet(D.Table({"Teppichart", "Dichte"}, {"Velours", 3})))
        Assert.Null(extractSheet(D.Table({"Teppichart", "Dicke"}, {"Velours", 3}, {"Velours", 4})))
        Assert.Null(extractSheet(D.Table({"Teppichart", "Dicke"})))
        Assert.Null(extractSheet(D.Table()))
        Dim u As New User
        u.Do(Sub() TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(last))
        ' Of the four refusals, one reports a wrong structure and two an unknown read error.
        Assert.Equal(1, u.Output.Split({"does not match the structure needed"}, StringSplitOptions.None).Length - 1)
        Assert.Equal(2, u.Output.Split({"Unknown error reading carpet base values"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub CarpetDiameterUsesTheCartCoreAndTheTableThickness()
        UI.Run(Sub()
                   ' Cart 1 has a 12.5 cm core; A's length has a decimal comma; "Sisal" is not in the table; cart 2 carries a carpet of length 0.
                   Dim u = D.Start(New D().Cart("1", 1, 0, "9", "12,5").Cart("2", 1, 20, "9").
                       Carpet("A", 10, 0, "Velours", "12,5").Carpet("B", 10, 5, "Sisal", "15").Carpet("C", 10, 20, "Velours", "0").
                       Line(1, 0, 10.5, 0, 10.5, 5).Line(1, 20, 10.5, 20), Thickness())
                   ' A's length "12,5" and cart 1's core "12,5" are both read with their decimal
                   ' comma and shown as 12.50.
                   Assert.Equal({"12.50", "12.50"}, {Row("A").Cells(0).Value, Row("A").Cells(2).Value})
                   ' Diameter(12.5, 8.5, 12.5): 0.10625 + 0.01227 = 0.11852, times 4 / 3.14 gives
                   ' 0.15098, root 0.389. Its footprint is 0.389², rounded to 0.151.
                   Assert.Equal(Math.Round(D.Diameter(12.5, 8.5, 12.5), 2, MidpointRounding.AwayFromZero), CDbl(Row("A").Cells(3).Value))
                   Assert.Equal(D.Footprint(12.5, 8.5, 12.5), CDbl(Row("A").Cells(4).Value))
                   ' B's type is not in the table. 0.016 equals Footprint(15, 0, 12.5): with zero
                   ' thickness only the core term 0.01227 remains, giving diameter 0.125 and
                   ' 0.015625, rounded to 0.016.
                   Assert.Equal(0.016, CDbl(Row("B").Cells(4).Value))
                   ' Three rows, where the yard-like layout would give five (A, B, a sum, C, a
                   ' sum). C, of length 0, cancels the area calculation, and the no-reference-data
                   ' notice shows again.
                   Assert.Equal(3, W.DGV_Result.Rows.Count)
                   Assert.True(W.TB_NoRefData.Visible)
                   Assert.Contains("Area calculation canceled: invalid carpet", u.Output)
               End Sub)
    End Sub

    <Fact>
    Public Sub RowsTurnRedFromWhereTheSumPassesTheCartArea()
        UI.Run(Sub()
                   ' Cart 1's area is 0.227 + 0.01 = 0.237. A alone fits, but B (Footprint(1, 8.5,
                   ' 10) = 0.144², rounded to 0.021) brings the sum to 0.248.
                   Dim p1 = D.Footprint(20, 8.5, 10)
                   D.Start(New D().Cart("1", 1, 0, (p1 + 0.01).ToString(Globalization.CultureInfo.InvariantCulture)).Cart("2", 1, 20, "9").
                       Carpet("A", 10, 0, "Velours", "20").Carpet("B", 10, 5, "Velours", "1").Carpet("C", 10, 10, "Velours", "1").Carpet("D", 10, 20, "Velours", "20").
                       Line(1, 0, 10.5, 0, 10.5, 5, 10.5, 10).Line(1, 20, 10.5, 20), Thickness())
                   ' Rows turn red from the carpet that passes the area onward, so B and the later
                   ' C are red, while D on cart 2 (area 9) is not.
                   Assert.Equal({Color.Empty, Color.Red, Color.Red, Color.Empty}, {"A", "B", "C", "D"}.Select(Function(p) Row(p).DefaultCellStyle.ForeColor))
                   Assert.Equal({Color.Red, Color.Empty}, Sums.Select(Function(r) r.DefaultCellStyle.ForeColor))
                   ' Cart 2's sum is D alone, which has P1's length and type and so the same
                   ' 0.227.
                   Assert.Equal(p1, CDbl(Sums(1).Cells(4).Value))
               End Sub)
    End Sub

    <Fact>
    Public Sub CarpetsOffEveryLineAreNoneWhenEachIsOnALine()
        UI.Run(Sub()
                   ' Cart 1's line holds A; cart 2's line, read after it, only an empty vertex.
                   D.Start(New D().Cart("1", 1, 0, "9").Cart("2", 1, 20, "9").Carpet("A", 10, 0, "Velours", "5").Line(1, 0, 10.5, 0).Line(1, 20, 20, 20))
                   Assert.Equal({"1", "2"}, Lines)
                   ' A, held by cart 1's line, must not count as off every line just because the
                   ' later line of cart 2 holds no carpet.
                   Assert.Empty(W.tOffLineCarpetList)
               End Sub)
    End Sub

    <Fact>
    Public Sub TheRollStartOnALineVertexDecidesTheCart()
        UI.Run(Sub()
                   ' A's insertion point, B's roll start point, C's insertion point (a block without RSP),
                   ' D's and E's common roll start, the roll start of F on another layer.
                   D.Start(New D().Cart("1", 1, 0, "9").Line(1, 0, 10, 0, 20.5, 0, 30, 0, 40.5, 0, 50.5, 0).
                       Carpet("A", 10, 0, "Velours", "5").Carpet("B", 20, 0, "Velours", "5").Carpet("C", 30, 0, "Velours", "5", block:="TEPPICH_OHNE_RSP").
                       Carpet("D", 40, 0, "Velours", "5").Carpet("E", 40, 0, "Velours", "5").Carpet("F", 50, 0, "Velours", "5", layer:="0"))
                   ' The vertices are (1,0), (10,0), (20.5,0), (30,0), (40.5,0) and (50.5,0). A's
                   ' insertion point lies on vertex 1 but not its roll start, so A stays unplaced.
                   ' B's roll start is vertex 2, and C, without RSP, counts by its insertion point
                   ' on vertex 3. D takes vertex 4, and E, sharing it, is left out.
                   Assert.Equal({"/", "1/2", "1/3", "1/4", "/", "/"}, {"A", "B", "C", "D", "E", "F"}.Select(Function(p) OnCart()(p)))
                   ' F, on layer 0, is not read as a carpet, so it is not listed.
                   Assert.Equal({"A", "B", "C", "D", "E"}, Carpets.Keys)
                   Assert.Equal({Red, Red}, {Carpets()("A"), Carpets()("E")})
                   ' Vertex 1, under A's insertion point only, and vertex 5, under F's roll start,
                   ' count as empty.
                   Assert.Equal({New Point3d(10, 0, 0), New Point3d(50.5, 0, 0)}, W.LB_EmptyVerts.Items.Cast(Of Point3d))
               End Sub)
    End Sub
End Class
