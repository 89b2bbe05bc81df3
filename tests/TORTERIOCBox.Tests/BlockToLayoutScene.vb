Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.CBox
Imports Cad = Bricscad.ApplicationServices.Application
Imports Settings = TORTERIO.CBox.My.MySettings

''' <summary>
''' Drawings and templates for the block-to-layout tests, built with the CAD stand-in and written
''' with its SaveAs; the window opened through Main; German texts; messages caught from the output.
''' </summary>
Friend Module BlockToLayoutScene
    Friend ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, "b2l_" & Guid.NewGuid.ToString("N"))).FullName

    Friend Function Rec(Of T As DBObject)(id As ObjectId) As T
        Return DirectCast(id.GetObject(OpenMode.ForRead), T)
    End Function

    Friend Function Layer(db As Database, name As String) As ObjectId
        Dim t = Rec(Of LayerTable)(db.LayerTableId)
        Return If(t.Has(name), t(name), t.Add(New LayerTableRecord With {.Name = name}))
    End Function

    ''' <summary>A block l x w centred on its base point (only a point when l is 0), with an angular dynamic property.</summary>
    Friend Function Block(db As Database, name As String, l As Double, w As Double) As ObjectId
        Dim def As New BlockTableRecord With {.Name = name}
        def.DynamicAngularProperties.Add("Winkel")
        Dim id = Rec(Of BlockTable)(db.BlockTableId).Add(def)
        Dim pl As New Polyline
        For Each c In {(-1, -1), (1, -1), (1, 1), (-1, 1)}
            pl.AddVertexAt(pl.NumberOfVertices, New Point2d(c.Item1 * l / 2, c.Item2 * w / 2), 0, 0, 0)
        Next
        def.AppendEntity(If(l = 0, New DBPoint, CType(pl, Entity)))
        Return id
    End Function

    ''' <summary>Inserts a block in model space; attributes as "TAG=value".</summary>
    Friend Function Insert(db As Database, def As ObjectId, x As Double, y As Double, rot As Double, dyn As Double, lay As String, ParamArray atts As String()) As BlockReference
        Dim br As New BlockReference(New Point3d(x, y, 0), def) With {.Rotation = rot}
        Rec(Of BlockTableRecord)(Rec(Of BlockTable)(db.BlockTableId)(BlockTableRecord.ModelSpace)).AppendEntity(br)
        br.LayerId = Layer(db, lay)
        For Each a In atts
            br.AttributeCollection.AppendAttribute(New AttributeReference With {.Tag = a.Split("="c)(0), .TextString = a.Split("="c)(1)})
        Next
        For Each p As DynamicBlockReferenceProperty In br.DynamicBlockReferencePropertyCollection
            p.Value = dyn
        Next
        Return br
    End Function

    ''' <summary>A viewport w x h at that scale, the named layers frozen in it.</summary>
    Friend Function VP(db As Database, w As Double, h As Double, scale As Double, ParamArray frozen As String()) As Viewport
        Dim v As New Viewport With {.Width = w, .Height = h, .CustomScale = scale}
        v.FreezeLayersInViewport(frozen.Select(Function(n) Layer(db, n)).ToList.GetEnumerator)
        Return v
    End Function

    ''' <summary>A paper layout with paper pw x ph and the viewports given (after its own paper-space viewport).</summary>
    Friend Function Sheet(db As Database, name As String, pw As Double, ph As Double, ParamArray vps As Viewport()) As Layout
        Dim working = HostApplicationServices.WorkingDatabase, createViewports = Cad.GetSystemVariable("CREATEVIEWPORTS")
        HostApplicationServices.WorkingDatabase = db
        Cad.SetSystemVariable("CREATEVIEWPORTS", 0)
        Dim l = Rec(Of Layout)(LayoutManager.Current.CreateLayout(name))
        Cad.SetSystemVariable("CREATEVIEWPORTS", createViewports)
        l.PlotPaperSize = New Point2d(pw, ph)
        For Each v In vps
            Rec(Of BlockTableRecord)(l.BlockTableRecordId).AppendEntity(v)
        Next
        HostApplicationServices.WorkingDatabase = working
        Return l
    End Function

    Friend Function Save(db As Database, name As String) As String
        Dim path = IO.Path.Combine(Folder, name)
        db.SaveAs(path, DwgVersion.Current)
        Return path
    End Function

    ''' <summary>
    ''' The drawing (cm, paper layout Blatt1 current): TEPPICH 4000 x 2000 as R1 (turned 0.3 plus
    ''' dynamic 0.5), R1 twice more, one without NAME, X9 without FARBE, Z1 on layer OTHER;
    ''' MITTEL 15000 x 10000 as M1; GROSS 30000 x 20000 as BIG.
    ''' </summary>
    Friend Function Drawing() As Database
        Dim db As New Database(True, False) With {.Insunits = UnitsValue.Centimeters}
        Dim t = Block(db, "TEPPICH", 4000, 2000)
        Insert(db, t, 1000, 2000, 0.3, 0.5, "CARPET_A", "NAME=R1", "FARBE=rot", "TYP=V")
        Insert(db, t, 20000, 0, 0, 0, "CARPET_B", "NAME=R1", "FARBE=blau", "TYP=V")
        Insert(db, t, 40000, 0, 0, 0, "CARPET_B", "NAME=R1", "FARBE=gelb", "TYP=V")
        Insert(db, t, 60000, 0, 0, 0, "CARPET_A", "FARBE=grün", "TYP=V")
        Insert(db, t, 80000, 0, 0, 0, "CARPET_B", "NAME=X9", "TYP=V")
        Insert(db, t, 100000, 0, 0, 0, "OTHER", "NAME=Z1", "FARBE=rot", "TYP=V")
        Insert(db, Block(db, "MITTEL", 15000, 10000), 0, 30000, 0, 0, "CARPET_A", "NAME=M1", "FARBE=rot", "TYP=V")
        Insert(db, Block(db, "GROSS", 30000, 20000), 0, 60000, 0, 0, "CARPET_A", "NAME=BIG", "FARBE=rot", "TYP=V")
        Sheet(db, "Blatt1", 297, 210)
        HostApplicationServices.WorkingDatabase = db
        LayoutManager.Current.CurrentLayout = "Blatt1"
        Return db
    End Function

    ''' <summary>
    ''' The template: A4 (viewport 280 x 190 at 1:50, MASS frozen), A3 (print 1:50, 400 x 280 at 1:50
    ''' with MASS frozen, then a detail 100 x 50 at 1:10 with TEXT frozen), A2 (inches, viewport
    ''' wider than the paper).
    ''' </summary>
    Friend Function Template(Optional name As String = "vorlage.dwg") As String
        Dim db As New Database(True, False)
        Sheet(db, "A4", 297, 210, VP(db, 280, 190, 0.02, "MASS"))
        Sheet(db, "A3", 420, 297, VP(db, 400, 280, 0.02, "MASS"), VP(db, 100, 50, 0.1, "TEXT")).CustomPrintScale = New CustomScale(1, 50)
        Sheet(db, "A2", 594, 420, VP(db, 700, 400, 0.02)).PlotPaperUnits = PlotPaperUnit.Inches
        Return Save(db, name)
    End Function

    Friend Function OpenDrawing(db As Database) As Document
        Return Cad.DocumentManager.Open(Save(db, "zeichnung.dwg"), False)
    End Function

    Friend Function Windows() As List(Of F_CARPET_BlockToLayout)
        Return System.Windows.Forms.Application.OpenForms.OfType(Of F_CARPET_BlockToLayout).ToList
    End Function

    ''' <summary>Closes an open window, stores the settings given and runs the item's Main on the drawing (CREATEVIEWPORTS at its default 1).</summary>
    Friend Function Window(doc As Document, Optional template As String = "", Optional display As String = "NAME", Optional layers As String = "CARPET*") As F_CARPET_BlockToLayout
        Windows.ForEach(Sub(f) f.Close())
        Settings.Default.BlockToLayout___LayoutTemplateDWG = template
        Settings.Default.BlockToLayout___AttNameForDisplay = display
        Settings.Default.BlockToLayout___LayerFilter = layers
        Cad.SetSystemVariable("CREATEVIEWPORTS", 1)
        Assert.True(New AcScriptObjects_CARPET_BlockToLayout().Main(doc))
        Return Windows.Single
    End Function

    ''' <summary>The standard drawing opened and its window on the standard template.</summary>
    Friend Function StandardWindow() As F_CARPET_BlockToLayout
        Return Window(OpenDrawing(Drawing()), Template())
    End Function

    Friend Function Items(lb As ListBox) As String()
        Return lb.Items.Cast(Of Object).Select(Function(o) o.ToString).ToArray
    End Function

    ''' <summary>The messages the code shows (on standard output) while the action runs.</summary>
    Friend Function Said(action As Action) As String
        Dim saved = Console.Out, output As New IO.StringWriter
        Console.SetOut(output)
        Try
            action()
        Finally
            Console.SetOut(saved)
        End Try
        Return output.ToString
    End Function

    ''' <summary>Runs the body on the UI thread with German texts.</summary>
    Friend Sub German(body As Action)
        UI.Run(Sub()
                   Dim saved = Globalization.CultureInfo.CurrentUICulture
                   Globalization.CultureInfo.CurrentUICulture = New Globalization.CultureInfo("de-DE")
                   Try
                       body()
                   Finally
                       Globalization.CultureInfo.CurrentUICulture = saved
                   End Try
               End Sub)
    End Sub

    ''' <summary>The viewports of a paper layout after its own paper-space viewport.</summary>
    Friend Function Viewports(db As Database, layoutName As String) As List(Of Viewport)
        Dim l = Rec(Of Layout)(Rec(Of DBDictionary)(db.LayoutDictionaryId)(layoutName))
        Return Rec(Of BlockTableRecord)(l.BlockTableRecordId).Cast(Of ObjectId).Select(Function(id) Rec(Of Viewport)(id)).Skip(1).ToList
    End Function

    Friend Function LayoutNames(db As Database) As String()
        Return Rec(Of DBDictionary)(db.LayoutDictionaryId).Cast(Of DBDictionaryEntry).Select(Function(e) e.Key).ToArray
    End Function

    Friend Function Frozen(v As Viewport) As String()
        Return v.GetFrozenLayers.Cast(Of ObjectId).Select(Function(id) Rec(Of LayerTableRecord)(id).Name).ToArray
    End Function

    Friend Function Paper(db As Database, layoutName As String) As Point2d
        Return Rec(Of Layout)(Rec(Of DBDictionary)(db.LayoutDictionaryId)(layoutName)).PlotPaperSize
    End Function

    ''' <summary>The id text of the model-space insertion at x.</summary>
    Friend Function IdAt(db As Database, x As Double) As String
        Dim ms = Rec(Of BlockTableRecord)(Rec(Of BlockTable)(db.BlockTableId)(BlockTableRecord.ModelSpace))
        Return ms.Cast(Of ObjectId).Single(Function(id) Rec(Of BlockReference)(id).Position.X = x).OldId.ToString
    End Function

    Friend Function Sorted(ParamArray keys As String()) As String()
        Return keys.OrderBy(Function(k) k).ToArray
    End Function

    ''' <summary>Answers the next modal dialog as a user would, as soon as it shows.</summary>
    Friend Sub WhenDialog(answer As Action(Of Form))
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim dlg = System.Windows.Forms.Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Modal)
                               If dlg Is Nothing Then Return
                               t.Dispose()
                               answer(dlg)
                           End Sub
        t.Start()
    End Sub
End Module
