Imports System.IO
Imports System.Reflection
Imports Bricscad.ApplicationServices
Imports OfficeOpenXml
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.CBox
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Test helper for carpet to cart: builds a drawing with carts, carpets and cart lines in the CAD
''' stand-in, opens it, runs the item behind the licence check (Main) and works its window as a user.
''' Cart block WAGEN: a 2 x 2 square round the base point, attributes ID, FLAECHE, KERN. Carpet
''' block TEPPICH: a 4 x 1 rectangle right of the base point, a hatch, the roll start POINT at (0.5, 0),
''' attributes POS, TYP, LAENGE, WAGENNR, WAGENPOS, RSP and the angular dynamic property Winkel;
''' TEPPICH_OHNE_RSP is the same without the RSP attribute.
''' </summary>
Friend Class CarpetDrawing
    Private ReadOnly pDb As New Database(True, False)
    Private ReadOnly pSpace As BlockTableRecord

    Friend Sub New()
        Dim layers = CType(pDb.LayerTableId.GetObject(OpenMode.ForRead), LayerTable)
        For Each name In {"WAGEN", "WAGENLINIE", "TEPPICH"}
            layers.Add(New LayerTableRecord With {.Name = name})
        Next
        Dim blocks = CType(pDb.BlockTableId.GetObject(OpenMode.ForRead), BlockTable)
        pSpace = CType(blocks(BlockTableRecord.ModelSpace).GetObject(OpenMode.ForRead), BlockTableRecord)
        Dim cart As New BlockTableRecord With {.Name = "WAGEN"}
        blocks.Add(cart)
        cart.AppendEntity(Rectangle(-1, -1, 1, 1))
        For Each tag In {"ID", "FLAECHE", "KERN"}
            cart.AppendEntity(New AttributeDefinition With {.Tag = tag, .TextString = "-"})
        Next
        For Each name In {"TEPPICH", "TEPPICH_OHNE_RSP"}
            Dim carpet As New BlockTableRecord With {.Name = name, .DynamicAngularProperties = New List(Of String) From {"Winkel"}}
            blocks.Add(carpet)
            carpet.AppendEntity(Rectangle(0, -0.5, 4, 0.5))
            carpet.AppendEntity(New Hatch)
            carpet.AppendEntity(New DBPoint(New Point3d(0.5, 0, 0)))
            For Each tag In {"POS", "TYP", "LAENGE", "WAGENNR", "WAGENPOS", "RSP"}.Take(If(name = "TEPPICH", 6, 5))
                carpet.AppendEntity(New AttributeDefinition With {.Tag = tag, .TextString = "-"})
            Next
        Next
    End Sub

    Private Shared Function Rectangle(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Polyline
        Dim p As New Polyline
        For Each v In {New Point2d(x1, y1), New Point2d(x2, y1), New Point2d(x2, y2), New Point2d(x1, y2)}
            p.AddVertexAt(p.NumberOfVertices, v, 0, 0, 0)
        Next
        Return p
    End Function

    Private Function Insert(block As String, x As Double, y As Double, layer As String, values As String()) As CarpetDrawing
        Dim blocks = CType(pDb.BlockTableId.GetObject(OpenMode.ForRead), BlockTable)
        Dim ref As New BlockReference(New Point3d(x, y, 0), blocks(block)) With {.Layer = layer}
        pSpace.AppendEntity(ref)
        Dim i = 0
        For Each id As ObjectId In CType(blocks(block).GetObject(OpenMode.ForRead), BlockTableRecord)
            Dim def = TryCast(id.GetObject(OpenMode.ForRead), AttributeDefinition)
            If def Is Nothing Then Continue For
            Dim att As New AttributeReference
            att.SetAttributeFromBlock(def, ref.BlockTransform)
            att.TextString = values(i)
            ref.AttributeCollection.AppendAttribute(att)
            i += 1
        Next
        Return Me
    End Function

    ''' <summary>A cart block on the cart layer.</summary>
    Friend Function Cart(id As String, x As Double, y As Double, area As String, Optional core As String = "10") As CarpetDrawing
        Return Insert("WAGEN", x, y, "WAGEN", {id, area, core})
    End Function

    ''' <summary>A carpet block on the carpet layer; its roll start is (x + 0.5, y).</summary>
    Friend Function Carpet(pos As String, x As Double, y As Double, type As String, length As String, Optional layer As String = "TEPPICH", Optional block As String = "TEPPICH") As CarpetDrawing
        Return Insert(block, x, y, layer, {pos, type, length, "", "", "RSP"})
    End Function

    ''' <summary>A polyline through the points (x1, y1, x2, y2, ...) on the cart-line layer.</summary>
    Friend Function Line(ParamArray xy As Double()) As CarpetDrawing
        Dim p As New Polyline With {.Layer = "WAGENLINIE"}
        For i = 0 To xy.Length - 1 Step 2
            p.AddVertexAt(p.NumberOfVertices, New Point2d(xy(i), xy(i + 1)), 0, 0, 0)
        Next
        pSpace.AppendEntity(p)
        Return Me
    End Function

    ''' <summary>Saves the drawing and opens it in the stand-in as the active document.</summary>
    Friend Function Open() As Document
        Dim path = IO.Path.Combine(IO.Path.GetTempPath, "carpets_" & Guid.NewGuid.ToString("N") & ".dwg")
        pDb.SaveAs(path, DwgVersion.Current)
        Return Application.DocumentManager.Open(path, False)
    End Function

    ' ---- the item, its window and the user ----

    ''' <summary>Every setting the tests rely on.</summary>
    Friend Shared Sub UseSettings()
        With AcScriptObjects_CARPET_CarpetToCart.AppSettings.getSharedInstance
            .CartLayername = "WAGEN" : .CartLine_Layername = "WAGENLINIE" : .CartBlockname = "WAGEN"
            .AttName_CartID = "ID" : .AttName_CartArea = "FLAECHE" : .AttName_CarpetCoreDiameter = "KERN"
            .CarpLayerName = "TEPPICH" : .CarpBlockname = "TEPP*" : .AttName_CarpetType = "TYP"
            .AttName_CarpetPos = "POS" : .AttName_CarpetLength = "LAENGE"
            .AttName_CarpetCartNumber = "WAGENNR" : .AttName_CarpetCartPosition = "WAGENPOS"
            .WarnSymLayerDouble = "WARN_DOPPELT" : .WarnSymLayerMissing = "WARN_FEHLT"
        End With
        Global.TORTERIO.CBox.My.MySettings.Default.CarpetToCart___ExcelBaseValuesFullFileName = ""
        Global.TORTERIO.CBox.My.MySettings.Default.CarpetToCart___ExcelExportFullFileName = ""
    End Sub

    Friend Shared Function Window() As F_CARPET_CarpetToCart
        Return System.Windows.Forms.Application.OpenForms.OfType(Of F_CARPET_CarpetToCart).FirstOrDefault
    End Function

    ''' <summary>Closes the window left by an earlier test, sets the settings, opens the drawing and runs Main.</summary>
    Friend Shared Function Start(drawing As CarpetDrawing, Optional table As String = "") As User
        Window()?.Close()
        Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Globalization.CultureInfo.CurrentUICulture = Globalization.CultureInfo.InvariantCulture
        UseSettings()
        Global.TORTERIO.CBox.My.MySettings.Default.CarpetToCart___ExcelBaseValuesFullFileName = table
        Dim doc = drawing.Open()
        Dim u As New User
        u.Do(Sub() Assert.True(New AcScriptObjects_CARPET_CarpetToCart().Main(doc)))
        Return u
    End Function

    Friend Shared Function Attributes(block As BlockReference) As Dictionary(Of String, String)
        Return block.AttributeCollection.Cast(Of ObjectId).Select(Function(a) CType(a.GetObject(OpenMode.ForRead), AttributeReference)).
            ToDictionary(Function(a) a.Tag, Function(a) a.TextString)
    End Function

    Friend Shared Function Entities(Of T As Entity)(Optional layer As String = Nothing) As List(Of T)
        Dim db = Application.DocumentManager.MdiActiveDocument.Database
        Dim blocks = CType(db.BlockTableId.GetObject(OpenMode.ForRead), BlockTable)
        Return CType(blocks(BlockTableRecord.ModelSpace).GetObject(OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId).
            Select(Function(id) TryCast(id.GetObject(OpenMode.ForRead), T)).
            Where(Function(e) e IsNot Nothing AndAlso (layer Is Nothing OrElse e.Layer = layer)).ToList
    End Function

    Friend Shared Function CarpetRef(pos As String) As BlockReference
        Return Entities(Of BlockReference).Single(Function(b) b.Name.StartsWith("TEPPICH") AndAlso Attributes(b)("POS") = pos)
    End Function

    Friend Shared Function Vertices(line As Polyline) As List(Of Point3d)
        Return Enumerable.Range(0, line.NumberOfVertices).Select(AddressOf line.GetPoint3dAt).ToList
    End Function

    ''' <summary>Writes a workbook whose first sheet holds the rows given (row 1 first).</summary>
    Friend Shared Function Table(ParamArray rows As Object()()) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath, "dicke_" & Guid.NewGuid.ToString("N") & ".xlsx")
        Using p As New ExcelPackage(New FileInfo(path))
            Dim ws = p.Workbook.Worksheets.Add("Dicke")
            For r = 0 To rows.Length - 1
                For c = 0 To rows(r).Length - 1
                    ws.Cells(r + 1, c + 1).Value = rows(r)(c)
                Next
            Next
            p.Save()
        End Using
        Return path
    End Function

    ''' <summary>Roll diameter in m from the rolled cross-section (length m, thickness mm, core cm; pi as 3.14).</summary>
    Friend Shared Function Diameter(length As Double, thickness As Double, core As Double) As Double
        Return Math.Round(Math.Sqrt((length * thickness / 1000 + core ^ 2 * 3.14 / 40000) * 4 / 3.14), 3)
    End Function

    ''' <summary>A roll's footprint on the cart: diameter squared, in m².</summary>
    Friend Shared Function Footprint(length As Double, thickness As Double, core As Double) As Double
        Return Math.Round(Diameter(length, thickness, core) ^ 2, 3)
    End Function
End Class

''' <summary>
''' The user at the window and the command line: answers picks from the lines given, closes message
''' boxes (keeping their texts), answers file dialogs, and keeps what the command line and the
''' host's message window showed.
''' </summary>
Friend Class User
    Friend ReadOnly Boxes As New List(Of String)
    Friend Output As String = ""
    ''' <summary>Typed into a file dialog's name box before its Open/Save button is clicked.</summary>
    Friend FileName As String

    Friend Sub [Do](action As Action, ParamArray picks As String())
        Dim lastMessage = TORTERIOMessaging.MessagesLastID()
        Dim saved = Console.Out
        Dim out As New StringWriter
        Console.SetIn(New StringReader(String.Join(vbLf, picks) & vbLf))
        Console.SetOut(out)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, AddressOf Answer
        timer.Start()
        Try
            action()
            TORTERIOMessaging.MessagesShow(lastMessage)
        Finally
            timer.Dispose()
            Console.SetOut(saved)
            Output &= out.ToString
        End Try
    End Sub

    Friend Sub Click(button As Button, ParamArray picks As String())
        [Do](AddressOf button.PerformClick, picks)
    End Sub

    ''' <summary>A mouse click (down, selection, up) on a list, raised as the control raises it.</summary>
    Friend Sub ClickOn(list As Control, selectItem As Action)
        [Do](Sub()
                 Dim e As New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)
                 Raise(list, "OnMouseDown", e)
                 selectItem()
                 Raise(list, "OnMouseClick", e)
             End Sub)
    End Sub

    Private Shared Sub Raise(c As Control, name As String, e As EventArgs)
        GetType(Control).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {e})
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList
            If f.GetType.Name = "MessageBoxForm" Then
                Boxes.Add(CStr(f.GetType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)))
                f.Close()
            ElseIf f.Modal AndAlso FileName IsNot Nothing Then
                Dim all = Descendants(f)
                all.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = FileName
                FileName = Nothing
                all.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Open" OrElse b.Text.Replace("&", "") = "Save").PerformClick()
            End If
        Next
    End Sub

    ''' <summary>Selects the setting in the grid, types the text into its value box and presses Enter.</summary>
    Friend Sub TypeSetting(grid As PropertyGrid, label As String, text As String)
        Dim root = grid.SelectedGridItem
        While root.Parent IsNot Nothing
            root = root.Parent
        End While
        grid.SelectedGridItem = root.GridItems(0).GridItems.Cast(Of GridItem).Single(Function(g) g.Label = label)
        Dim box = Descendants(grid).OfType(Of TextBox).Single
        box.Text = text
        [Do](Sub() box.PreProcessMessage(Message.Create(box.Handle, &H100, New IntPtr(Keys.Enter), IntPtr.Zero)))
    End Sub

    Friend Shared Function Descendants(c As Control) As List(Of Control)
        Dim all As New List(Of Control)
        For Each child As Control In c.Controls
            all.Add(child)
            all.AddRange(Descendants(child))
        Next
        Return all
    End Function
End Class
