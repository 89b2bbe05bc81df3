' Links cart blocks to carpet blocks in the drawing through polylines and checks how much cart
' area the carpets on each cart need. A cart line starts at a cart's insertion point and has a
' vertex at each carpet's roll-start point. refreshForm finds each such line with assignCart,
' matches carpets to its vertices with getIntersects, reads them with readObjects, and writes the
' cart number and vertex index back into each carpet. It then fills the shared modeless form with
' on-line, off-line, multi-cart and empty-cart lists and an area grid from generateGrid. The other
' Friend methods draw, edit, rotate, mark, zoom and export on demand, and every layer, block and
' attribute name comes from the AppSettings singleton.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports System.Reflection
Imports OfficeOpenXml
Imports System.IO
Imports System.Text.RegularExpressions

<Serializable>
Public Class AcScriptObjects_CARPET_CarpetToCart
    Inherits CBoxBase
#Region "Constants"
    ''' <summary>
    ''' Tag searched by getRollStart. A carpet block with an attribute matching it takes its
    ''' roll-start point from a point entity inside the exploded block, or else from that
    ''' attribute's position.
    ''' </summary>
    Private Const RollStartPntAttrName As String = "RSP"
    ''' <summary>
    ''' Layer for markPoint's circles. markPoint creates it when absent and otherwise erases
    ''' everything on it before drawing, so each call replaces the previous set of marks.
    ''' </summary>
    Private Const pPntLayerName As String = "Punkt_Markierungen"
    ''' <summary>
    ''' Radius, in drawing units, of each circle markPoint draws.
    ''' </summary>
    Private Const pRadius As Double = 1.0
    ''' <summary>
    ''' Worksheet name exportDGV writes to. When a sheet of that name exists and overwriting is off,
    ''' a bracketed number is appended to it.
    ''' </summary>
    Private Const pSheetName As String = "TeppichWagen"
    ''' <summary>
    ''' Share of the view's width and height that zoomToObject gives the object.
    ''' </summary>
    Private Const pZoomConst As Double = 0.7
#End Region
    ''' <summary>
    ''' One form instance kept across runs of Main. It is rebuilt only when it was never created or
    ''' has been disposed, so its lists and grid survive between refreshes.
    ''' </summary>
    Private Shared pAppForm As F_CARPET_CarpetToCart = Nothing

#Region "Props"
    ''' <summary>
    ''' Each text property picks German when LanguageCodeShort begins with DE in any case, and
    ''' English otherwise. The same test chooses the language of most messages posted in this class.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Wagenblöcke einfügen und jeweils Teppiche zuweisen."
            Else
                Return "Blockinsertion creation for cart and assign carpets."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Prefixes the group name and a line break to the same text that AcScriptItemName
                ' returns.
                Return AcScriptItemGroupName & ": " & vbNewLine & "Wagenblöcke einfügen und jeweils Teppiche zuweisen."
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Blockinsertion creation for cart and assign carpets."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' Indexed by the numeric language code, so the group name follows the same language
            ' setting as the texts around it.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_USERSPECCARPET(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Wagenblöcke einfügen und jeweils Teppiche zuweisen."
            Else
                Return "Blockinsertion creation for cart and assign carpets."
            End If
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Builds a one-paragraph description in the chosen language and ends it with a line break.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim ret As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            ret = "Fügt Wagenblöcke in die Zeichnung ein, und weist diesen durch eine Linienverbindung Teppiche zu, die darin geladen werden sollen."
            ret &= vbNewLine
        Else
            ret = "Inserts blocks for cart to transport carpets and then assign carpet-blocks to it."
            ret &= vbNewLine
        End If
        Return ret
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "CARPET,TORTERIO_*"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2021-11-01"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2021-12-04"
        End Get
    End Property

    ''' <summary>
    ''' Auto-implemented read-only properties. Only the constructor below fills their backing
    ''' fields.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String
    Public Overrides ReadOnly Property TORTERIORegAppID As String

    ''' <summary>
    ''' Sets the registration name and ID through the backing fields, because the properties
    ''' themselves have no setters.
    ''' </summary>
    Public Sub New()
        _TORTERIORegAppName = "CBox_Advanced"
        _TORTERIORegAppID = "5930"
    End Sub
    ''' <summary>
    ''' Does no work with the given path and reports success.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim ret As Boolean = False
        Try

            ret = True
        Catch ex As Exception

        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Runs Main only when IsActivated accepts the executing assembly. Otherwise it posts a 'not
    ''' activated' message naming the registration name and the assembly, and returns False.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim ret As Boolean = True
        If Me.IsActivated(Assembly.GetExecutingAssembly) Then
            Try
                ' Any exception escaping Main becomes False plus a generic message, so the caller
                ' never sees the exception itself.
                ret = Main(AcadDoc)
            Catch ex As Exception
                ret = False
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Unbekannter Fehler aufgetreten.")
                Else
                    TORTERIOMessaging.MessageAdd2("Unknown exception.")
                End If
            End Try
        Else
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If
            ret = False
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Opens or reuses the shared form and fills it through refreshForm with the lines found on the
    ''' configured cart-line layer. Errors are posted as messages, and the result stays True.
    ''' </summary>
    Public Function Main(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As Boolean


        Dim ret As Boolean = True
        Dim trACT As Transaction = Nothing
        Dim selLine As SelectionSet = selectLine(AcadDoc, False)

        Try
            If pAppForm Is Nothing OrElse pAppForm.IsDisposed Then
                pAppForm = New F_CARPET_CarpetToCart
            End If

            ' refreshForm takes the form ByRef, so a form it has to create also ends up in
            ' pAppForm.
            refreshForm(pAppForm, AppSettings.getSharedInstance.CartLine_Layername)
        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Unbekannter Fehler: " & ex.Message)
            Else
                TORTERIOMessaging.MessageAdd2("Unknown error: " & ex.Message)
            End If
        Finally
            If trACT IsNot Nothing Then
                trACT.Dispose()
                trACT = Nothing
            End If

        End Try
        Return ret
    End Function
#Region "select selections"
    ''' <summary>
    ''' Collects the objects matching the type pattern *POLYLINE* on the given layers. Semicolons in
    ''' the layer list become commas, and a blank list becomes *, which stands for all layers.
    ''' UserSelects is passed straight to the helper; every caller in this class passes False.
    ''' </summary>
    Private Shared Function selectLine(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByVal UserSelects As Boolean, Optional LineLayer As String = "*") As SelectionSet
        Dim ret As SelectionSet = Nothing
        ' A list written as 'A;B' becomes 'A,B' for the filter.
        Dim lineLayer2 As String = LineLayer.Replace(";", ",")
        If String.IsNullOrWhiteSpace(lineLayer2) Then
            lineLayer2 = "*"
        End If

        Try
            ret = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor,
                                                                "*POLYLINE*",
                                                                lineLayer2.Replace(";", ","),
                                                                True,
                                                                UserSelects,
                                                                "")
        Catch ex As Exception
            ' A failing selection is reported and then treated like an empty one.
            ret = Nothing
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Unbekannter Fehler aufgetreten.", ex)
            Else
                TORTERIOMessaging.MessageAdd2("Unknown exception.", ex)
            End If

        End Try

        ' An empty selection is disposed and returned as Nothing, so callers only have to test for
        ' Nothing before using the set.
        If ret IsNot Nothing Then
            If ret.Count = 0 Then
                ret.Dispose()
                ret = Nothing
            End If
        End If
        Return ret
    End Function
#End Region

#Region "Main functions"
    ''' <summary>
    ''' Reads every cart block on CartLayer in model space. It splits them into the cart sitting at
    ''' StartPt and all other carts keyed by cart ID. Returns Nothing when the selection finds no
    ''' carts or fails. Otherwise it returns a tuple whose Item1 is Nothing when no cart lies at
    ''' StartPt.
    ''' </summary>
    Private Shared Function assignCart(ByVal CartLayer As String, ByVal Form As F_CARPET_CarpetToCart, ByVal StartPt As Point3d, ByRef TrAct As Transaction) As Tuple(Of myCart, SortedList(Of String, myCart))
        Dim ret As Tuple(Of myCart, SortedList(Of String, myCart)) = Nothing
        Dim startPtCart As myCart = Nothing
        Dim otherCarts As New SortedList(Of String, myCart)
        Dim selCart As PromptSelectionResult = Nothing
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument

        ' Three conditions combined: layout Model, entity type INSERT and the cart layer. Only
        ' block references in model space on that layer are read.
        Dim fSelection As TypedValue() = New TypedValue(2) {}
        fSelection(0) = New TypedValue(DxfCode.LayoutName, "Model")
        fSelection(1) = New TypedValue(DxfCode.Start, "INSERT")
        fSelection(2) = New TypedValue(DxfCode.LayerName, CartLayer)
        Dim selfilter As New SelectionFilter(fSelection)
        ' SelectAll scans the whole drawing without prompting.
        selCart = acDoc.Editor.SelectAll(selfilter)

        Dim cartBlockRef As BlockReference = Nothing
        Dim cartObj As ObjectId = Nothing
        Dim coreDiam As String = ""
        Dim area As String = ""
        Dim id As String = ""
        Dim pos As Point3d = Nothing

        If selCart.Status = PromptStatus.OK Then
            For Each cartJ As ObjectId In selCart.Value.GetObjectIds
                If cartJ.IsValid AndAlso Not cartJ.IsErased Then
                    cartBlockRef = TryCast(TrAct.GetObject(cartJ, OpenMode.ForRead), BlockReference)
                    pos = cartBlockRef.Position()
                    ' Attribute values are reset for each cart, so a cart missing an attribute
                    ' gets an empty string rather than the previous cart's value.
                    coreDiam = "" : area = "" : id = ""
                    cartObj = cartJ
                    Dim cartAtts As AttributeCollection = cartBlockRef.AttributeCollection
                    For Each attJ As ObjectId In cartAtts
                        If attJ.IsValid AndAlso Not attJ.IsErased Then
                            Dim attRef As AttributeReference = TrAct.GetObject(attJ, OpenMode.ForRead)

                            ' Tags are compared upper-cased on both sides, so the configured
                            ' attribute names match in any case. A tag matching none of the three
                            ' names is ignored.
                            Select Case attRef.Tag.ToUpper
                                Case AppSettings.getSharedInstance.AttName_CartArea.ToUpper
                                    area = attRef.TextString
                                Case AppSettings.getSharedInstance.AttName_CarpetCoreDiameter.ToUpper
                                    coreDiam = attRef.TextString
                                Case AppSettings.getSharedInstance.AttName_CartID.ToUpper
                                    id = attRef.TextString
                            End Select
                        End If
                    Next

                    ' The start cart is the one whose insertion point lies within the global point
                    ' tolerance of StartPt. If several carts do, the last one read wins.
                    If (StartPt - cartBlockRef.Position()).Length <= Teigha.Geometry.Tolerance.Global.EqualPoint Then
                        startPtCart = New myCart(coreDiam, area, id, cartObj, pos)
                    Else
                        ' Among carts sharing an ID, the first one read is kept and later ones are
                        ' dropped without a message. Carts with no ID attribute all share the
                        ' empty key.
                        If Not otherCarts.ContainsKey(id) Then
                            otherCarts.Add(id, New myCart(coreDiam, area, id, cartObj, pos))
                        End If
                    End If
                End If
            Next
            ' When the selection succeeded, Item2 is always a list, possibly empty.
            ret = New Tuple(Of myCart, SortedList(Of String, myCart))(startPtCart, otherCarts)
        Else
            ret = Nothing
        End If


        Return ret
    End Function

    ''' <summary>
    ''' Wraps each selected carpet block as a position/ObjectId pair keyed 0, 1, 2 … in selection
    ''' order, which is the shape readObjects expects. Returns Nothing for a missing or empty
    ''' selection. If a read fails, the message is posted and the pairs gathered so far are
    ''' returned.
    ''' </summary>
    Private Shared Function getAllCarpets(ByRef TrAct As Transaction, ByVal SelectionIDs As ObjectIdCollection) As SortedList(Of Integer, myPtObjPair)
        Dim ret As SortedList(Of Integer, myPtObjPair) = Nothing

        If SelectionIDs IsNot Nothing AndAlso SelectionIDs.Count > 0 Then
            ret = New SortedList(Of Integer, myPtObjPair)
            Dim carpObj As BlockReference = Nothing
            Try
                Dim ind As Integer = 0
                For Each obj As ObjectId In SelectionIDs
                    carpObj = TryCast(TrAct.GetObject(obj, OpenMode.ForRead), BlockReference)
                    ' Position is the block's insertion point, not its roll-start point.
                    ret.Add(ind, New myPtObjPair(carpObj.Position, carpObj.ObjectId))
                    ind += 1
                Next
            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Unbekannter Fehler: " & ex.Message)
                Else
                    TORTERIOMessaging.MessageAdd2("Unknown error: " & ex.Message)
                End If
            Finally
                If carpObj IsNot Nothing Then
                    carpObj.Dispose()
                    carpObj = Nothing
                End If
            End Try
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Sorts the carpets into those whose roll-start point coincides with a vertex of the line's
    ''' polyline and all the others. Item1 is keyed by vertex index, Item2 by a running count from
    ''' 0. As a side effect, every vertex without a carpet is added to Line.Empty. If the id is not
    ''' a polyline, the lists come back as filled up to the failure.
    ''' </summary>
    Private Shared Function getIntersects(ByVal TrAct As Transaction, ByVal Line As myLine, ByVal SelectionIDs As ObjectIdCollection) As Tuple(Of SortedList(Of Integer, myPtObjPair), SortedList(Of Integer, myPtObjPair))
        Dim retInts As New SortedList(Of Integer, myPtObjPair)
        Dim retNonInts As New SortedList(Of Integer, myPtObjPair)
        Dim carpObj As BlockReference = Nothing


        Try
            Dim poly As Polyline = TrAct.GetObject(Line.ObjID, OpenMode.ForRead)
            Dim matchedCarpets As New List(Of Teigha.DatabaseServices.ObjectId)
            Dim indNonInts As Integer = 0

            ' Vertices keyed by index. For a line running cart → A → B, the keys are 0 for the
            ' cart and 1 and 2 for the carpets.
            Dim lineVertices As New SortedList(Of Integer, Teigha.Geometry.Point3d)
            For i As Integer = 0 To poly.NumberOfVertices - 1
                lineVertices.Add(i, poly.GetPoint3dAt(i))
            Next


            For Each carpJObjId As ObjectId In SelectionIDs
                carpObj = TryCast(TrAct.GetObject(carpJObjId, OpenMode.ForRead), BlockReference)

                ' Once as many carpets are matched as the line has vertices, no further carpet is
                ' compared, and all remaining carpets fall into the non-intersecting list.
                If matchedCarpets.Count <> lineVertices.Count Then
                    For Each pt As KeyValuePair(Of Integer, Point3d) In lineVertices
                        ' The roll-start point is the point compared, while the pair stores the
                        ' block's insertion point.
                        Dim rollStartPt As Point3d = getRollStart(TrAct, carpObj)
                        ' IsEqualTo applies the global tolerance, so a vertex snapped onto the
                        ' roll-start point matches despite rounding noise.
                        If pt.Value.IsEqualTo(rollStartPt) Then
                            If Not retInts.ContainsKey(pt.Key) Then 'add only if no vert for this key exists
                                matchedCarpets.Add(carpObj.ObjectId)
                                retInts.Add(pt.Key, New myPtObjPair(carpObj.Position, carpObj.ObjectId))
                            End If
                            ' A carpet stops at its first matching vertex. If an earlier carpet
                            ' already took that vertex, this carpet stays unmatched and goes to
                            ' the non-intersecting list.
                            Exit For
                        End If
                    Next
                End If


                ' Example: carpets A at vertex 1, B at vertex 2 and C off the line give Item1 {1:
                ' A, 2: B} and Item2 {0: C}.
                If matchedCarpets.Contains(carpObj.ObjectId) = False Then
                    retNonInts.Add(indNonInts, New myPtObjPair(carpObj.Position, carpObj.ObjectId))
                    indNonInts += 1
                End If
            Next

            'get empty vertices
            For i As Integer = 0 To poly.NumberOfVertices - 1
                ' In the lines refreshForm accepts, vertex 0 sits on the cart. Unless a roll-start
                ' point lies there, it lands in Line.Empty too, and refreshForm later removes cart
                ' positions from the empty-vertex list.
                If retInts.ContainsKey(i) = False Then
                    ' The Contains test keeps Line.Empty free of duplicates, so refreshForm's two
                    ' calls on the same line list each vertex once.
                    If Line.Empty.Contains(poly.GetPoint3dAt(i)) = False Then
                        Line.Empty.Add(poly.GetPoint3dAt(i))
                    End If
                End If
            Next
        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("getIntersect Fehler: " & ex.Message)
            Else
                TORTERIOMessaging.MessageAdd2("getIntersect error: " & ex.Message)
            End If
        Finally
            If carpObj IsNot Nothing Then
                carpObj.Dispose()
                carpObj = Nothing
            End If
        End Try


        Return New Tuple(Of SortedList(Of Integer, myPtObjPair), SortedList(Of Integer, myPtObjPair))(retInts, retNonInts)
    End Function
#End Region
#Region "File Handler"
    ''' <summary>
    ''' Reads the reference workbook that maps carpet type to thickness. The worksheet at index 1
    ''' must hold Teppichart in cell A1 and Dicke in B1, compared upper-cased. Rows from 2 on are
    ''' read until the first row with a blank cell in column A or B. Returns Nothing on a wrong
    ''' header, on any error, or when no row was read.
    ''' </summary>
    Friend Shared Function extractSheet(ByVal Path As String) As Dictionary(Of String, String)
        Dim ret As New Dictionary(Of String, String)
        Try
            Dim fi As New FileInfo(Path)
            Dim p As ExcelPackage = New ExcelPackage(fi)
            Dim wsh As ExcelWorksheet = p.Workbook.Worksheets(1)
            ' Dimension is Nothing for an empty worksheet. Reading it then throws, and the Catch
            ' returns Nothing.
            Dim rowCount As Integer = wsh.Dimension.End.Row
            Dim nameOK As Boolean = True
            If nameOK Then
                nameOK = If(wsh.GetValue(1, 1) IsNot Nothing, wsh.GetValue(1, 1).ToString.ToUpper = "TEPPICHART", False)
            End If
            If nameOK Then
                nameOK = If(wsh.GetValue(1, 2) IsNot Nothing, wsh.GetValue(1, 2).ToString.ToUpper = "DICKE", False)
            End If

            If nameOK Then
                ' Reading stops at the first gap, so rows after an empty row are ignored even when
                ' they are filled.
                For j As Integer = 2 To rowCount
                    If wsh.GetValue(j, 1) IsNot Nothing AndAlso
                           wsh.GetValue(j, 2) IsNot Nothing AndAlso
                           Not String.IsNullOrWhiteSpace(wsh.GetValue(j, 1).ToString) AndAlso
                           Not String.IsNullOrWhiteSpace(wsh.GetValue(j, 2).ToString) Then
                        ' Keeps only digits, commas, dots and the pipe sign in the thickness, so
                        ' '4,5 mm' becomes '4,5'. A type listed twice makes Add throw, and the
                        ' whole result becomes Nothing.
                        ret.Add(wsh.GetValue(j, 1).ToString, Regex.Replace(wsh.GetValue(j, 2).ToString, "[^\d|,.]", ""))
                    Else
                        Exit For
                    End If
                Next
            Else
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Gewählte Excel-Datei entspricht nicht der geforderten Struktur (Spalten: Teppichart,Dicke)")
                Else
                    TORTERIOMessaging.MessageAdd2("Selected Excel-File does not match the structure needed (Columns: Teppichart,Dicke)")
                End If
                ret = Nothing
            End If

        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Unbekannter Fehler beim Auslesen der Teppichgrundwerte: " & ex.Message)
            Else
                TORTERIOMessaging.MessageAdd2("Unknown error reading carpet base values: " & ex.Message)
            End If
            ret = Nothing
        End Try

        ' A correct header with no data rows is treated like a failure.
        If ret IsNot Nothing Then
            If ret.Count = 0 Then
                ret = Nothing
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Derives the outer diameter of a rolled carpet from its cross-section area. The area is
    ''' Length*Thickness/1000 for the wound layers plus Core²*3.14/40000, which is the circle area
    ''' for diameter Core/100. The code then solves area = 3.14*d²/4 for d and rounds to three
    ''' places. Example: Length 20, Core 10 and Thickness 5 give 0.1 + 0.00785 = 0.10785. Times
    ''' 4/3.14 that is 0.13739, whose root rounds to 0.371.
    ''' </summary>
    Private Shared Function carpetDiameter(ByVal Length As Double, ByVal Core As Double, ByVal Thickness As Double) As Double
        Dim ergebnis As Double
        ergebnis = Math.Round(Math.Sqrt(((Length * Thickness / 1000) + (Core ^ 2 * 3.14 / 40000)) * 4 / 3.14), 3)
        Return ergebnis
    End Function


    ''' <summary>
    ''' Appends one block of rows to the result grid for the carpets of one cart line, followed by a
    ''' bold sum row. Each carpet's floor area is its roll diameter squared, summed in list order,
    ''' and every row from the first one that pushes the sum past the cart area is red. Returns
    ''' False and stops at the first carpet whose length is not positive, leaving that block without
    ''' a sum row.
    ''' </summary>
    Private Shared Function generateGrid(ByVal Line As KeyValuePair(Of Integer, myLine), ByVal CarpList As SortedList(Of String, myCarpet), ByVal RefData As Dictionary(Of String, String), ByRef Form As F_CARPET_CarpetToCart, ByVal ClearRows As Boolean) As Boolean
        Dim ret As Boolean = True
        Dim sum As Double

        If Form.DGV_Result Is Nothing Then
            'do nothing
        Else
            ' Rows are cleared only when ClearRows is set, which refreshForm does for the first
            ' line, so later lines append below it.
            If ClearRows Then
                Form.DGV_Result.Rows.Clear()
            End If
        End If
        If Form.DGV_Result Is Nothing Then
            Form.DGV_Result = New DataGridView
        End If

        With Form.DGV_Result
            ' The five fixed columns are created once and reused on later calls. Their German
            ' headers become the header row in exportDGV.
            If Not .Columns.Contains("colLen") Then
                .Columns.Add("colLen", "Rollenlänge (m)")
            End If
            If Not .Columns.Contains("colName") Then
                .Columns.Add("colName", "Teppich")
            End If
            If Not .Columns.Contains("colCore") Then
                .Columns.Add("colCore", "Kern (cm)")
            End If
            If Not .Columns.Contains("colDiam") Then
                .Columns.Add("colDiam", "Durchmesser (m)")
            End If
            If Not .Columns.Contains("colArea") Then
                .Columns.Add("colArea", "Fläche (m²)")
            End If

            For i As Integer = 0 To .Columns.Count - 1
                ' With programmatic sorting, a header click does not reorder the rows, so carpet
                ' rows stay above their sum row.
                .Columns(i).SortMode = DataGridViewColumnSortMode.Programmatic
            Next
            Dim rowCount As Integer = 0
            ' The core diameter comes from the cart at the line's start, not from the carpet, so
            ' all carpets of a line use the same core. Commas become dots because Val reads only
            ' dots, and an empty or non-numeric value gives 0.
            Dim cartCoreDiam As Double = Val(Line.Value.Cart.Core.Replace(",", "."))
            ' Cart area is parsed the same way. A value of 0 turns every row with a positive area
            ' red.
            Dim cartArea As Double = Val(Line.Value.Cart.Area.Replace(",", "."))
            Dim rowInd As Integer = .Rows.Count

            For Each carp As myCarpet In CarpList.Values
                rowCount += 1
                Dim name As String = carp.Name
                Dim length As Double = carp.Length

                If length > 0 Then
                    Dim thickness As Double = Val(carp.Thickness.Replace(",", "."))
                    Dim diam As Double = carpetDiameter(length, cartCoreDiam, thickness)
                    ' Area is the square the upright roll covers. With carpetDiameter's example of
                    ' 0.371 it is 0.138.
                    Dim area As Double = Math.Round(diam ^ 2, 3)
                    sum += area
                    Dim rowValues As New List(Of Object)
                    rowValues.Add(length.ToString("0.00"))
                    rowValues.Add(name)
                    rowValues.Add(cartCoreDiam.ToString("0.00"))
                    rowValues.Add(diam.ToString("0#.00"))
                    rowValues.Add(area)

                    ' Each block attribute follows the five fixed values as an extra column named
                    ' after its tag. Values are placed by position, in the order of the carpet's
                    ' attribute dictionary.
                    For Each attJ As KeyValuePair(Of String, String) In carp.Attributes
                        If Not .Columns.Contains(attJ.Key) Then
                            .Columns.Add(attJ.Key, attJ.Key)
                        End If
                        rowValues.Add(attJ.Value)
                    Next
                    Dim row As Object() = rowValues.ToArray

                    ' Example with cart area 0.3 and areas 0.138, 0.138 and 0.05: the sums run
                    ' 0.138, 0.276 and 0.326, so only the third row and the sum row turn red.
                    If sum > cartArea Then
                        'draw row red

                        Dim newCellStyle As New DataGridViewCellStyle
                        newCellStyle.ForeColor = System.Drawing.Color.Red
                        ' Rows.Add returns the new row's index, which is used to give just that
                        ' row the red style.
                        rowInd = .Rows.Add(row)
                        Dim newRow As DataGridViewRow = .Rows(rowInd)
                        newRow.DefaultCellStyle = newCellStyle
                    Else
                        .Rows.Add(row)
                    End If

                    ' The sum row follows the last carpet of the list. It has blanks in the first
                    ' three cells, the label under the diameter column and the total under the
                    ' area column.
                    If rowCount = CarpList.Count Then
                        'add sum row
                        Dim rowIndSum As Integer = .Rows.Add(New Object() {"", "", "", "Summe: ", sum})
                        Dim newRowSum As DataGridViewRow = .Rows(rowIndSum)
                        Dim newCellStyleSum As DataGridViewCellStyle
                        ' The sum row is red and bold when the total exceeds the cart area, and
                        ' bold only otherwise.
                        If sum > cartArea Then
                            newCellStyleSum = New DataGridViewCellStyle With {
                                .ForeColor = System.Drawing.Color.Red,
                                .Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold)
                            }
                        Else
                            newCellStyleSum = New DataGridViewCellStyle With {
                                .Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold)
                            }
                        End If
                        newRowSum.DefaultCellStyle = newCellStyleSum

                    End If
                Else
                    ' A carpet with length 0 or less ends this block. refreshForm then shows the
                    ' no-reference hint and an 'invalid carpet' message.
                    ret = False
                    Exit For
                End If
            Next
        End With
        Return ret
    End Function

#End Region
#Region "attribute handling"
    ''' <summary>
    ''' Reads the carpet blocks listed in Objects into myCarpet entries keyed by their position
    ''' attribute. Type, position and length come from the configured tags, thickness comes from
    ''' RefData by exact type name, and every attribute also goes into Attributes. Only blocks with
    ''' both a position and a type are kept. With UpdateAttributes, the cart number and the Objects
    ''' key are written back into the block. Returns Nothing if anything fails outside the
    ''' per-carpet handler.
    ''' </summary>
    Private Shared Function readObjects(ByRef TrAct As Transaction,
                                        ByVal Objects As SortedList(Of Integer, myPtObjPair),
                                        ByVal RefData As Dictionary(Of String, String),
                                        Optional ByVal CartNumber As Integer = 0,
                                        Optional ByVal UpdateAttributes As Boolean = False,
                                        Optional ByRef Form As F_CARPET_CarpetToCart = Nothing) As SortedList(Of String, myCarpet)
        Dim ret As New SortedList(Of String, myCarpet)
        Dim carpObj As BlockReference = Nothing
        Dim lock1 As DocumentLock = Nothing

        Try
            ' The document is locked because each block is opened for write, which the attribute
            ' updates need.
            lock1 = Application.DocumentManager.MdiActiveDocument.LockDocument()

            If Objects IsNot Nothing Then


                For Each carpJObjPair As KeyValuePair(Of Integer, myPtObjPair) In Objects
                    Dim objId As ObjectId = carpJObjPair.Value.ObjID
                    If objId.IsValid Then
                        Dim index As Integer = carpJObjPair.Key
                        ' Opened ForWrite even when UpdateAttributes is False. A non-block id
                        ' makes carpObj Nothing, and the next line throws into the outer handler.
                        carpObj = TryCast(TrAct.GetObject(objId, OpenMode.ForWrite), BlockReference)

                        Dim carpAtts As AttributeCollection = carpObj.AttributeCollection
                        Dim attName As String = ""
                        Dim attPos As String = ""
                        Dim attCore As String = ""
                        Dim attThick As String = ""
                        Dim attLengthDec As Double = 0
                        Dim attsDict As Dictionary(Of String, String) = New Dictionary(Of String, String)

                        If carpAtts IsNot Nothing Then
                            For Each attJ As ObjectId In carpAtts
                                If attJ.IsValid AndAlso Not attJ.IsErased Then
                                    Dim attRef As AttributeReference = TrAct.GetObject(attJ, OpenMode.ForRead)
                                    ' A block with two attributes of the same tag makes Add throw.
                                    ' That reaches the outer handler, and the whole result becomes
                                    ' Nothing.
                                    attsDict.Add(attRef.Tag, attRef.TextString)
                                    Select Case attRef.Tag.ToUpper
                                        Case AppSettings.getSharedInstance.AttName_CarpetType.ToUpper
                                            attName = attRef.TextString
                                        Case AppSettings.getSharedInstance.AttName_CarpetPos.ToUpper
                                            attPos = attRef.TextString
                                        Case AppSettings.getSharedInstance.AttName_CarpetLength.ToUpper
                                            ' Length is parsed with commas turned into dots. A
                                            ' missing or non-numeric value leaves 0, and
                                            ' generateGrid later stops at such a carpet.
                                            attLengthDec = Val(attRef.TextString.Replace(",", "."))
                                    End Select

                                    ' The lookup runs after every attribute, so the thickness is
                                    ' found once the type attribute has been read, whatever the
                                    ' attribute order. A type missing from RefData leaves the
                                    ' thickness empty, which generateGrid parses as 0.
                                    For Each thickElem As KeyValuePair(Of String, String) In RefData
                                        If attName = thickElem.Key Then
                                            attThick = thickElem.Value.Replace(",", ".")
                                        End If
                                    Next

                                End If
                            Next
                        End If

                        ' Blocks lacking a position or a type are skipped without a message and
                        ' appear in no list.
                        If String.IsNullOrWhiteSpace(attPos) = False AndAlso String.IsNullOrWhiteSpace(attName) = False Then
                            Try

                                ' Index and PosOnCart both take the Objects key. For carpets from
                                ' getIntersects this is the vertex number, for example 1 for the
                                ' first carpet after the cart. For off-line carpets it is the
                                ' running count.
                                Dim newCarpet As New myCarpet(attName,
                                                              attLengthDec,
                                                              attPos,
                                                              attCore,
                                                              attThick,
                                                              index,
                                                              objId,
                                                              CartNumber,
                                                              carpJObjPair.Key, attsDict)

                                ' The values go through the caller's transaction and persist only
                                ' if the caller commits it.
                                If UpdateAttributes Then
                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, carpAtts, AppSettings.getSharedInstance.AttName_CarpetCartNumber, newCarpet.Cart.ToString, False, False)
                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, carpAtts, AppSettings.getSharedInstance.AttName_CarpetCartPosition, newCarpet.PosOnCart.ToString, False, False)
                                End If

                                If String.IsNullOrWhiteSpace(newCarpet.Pos) = False Then
                                    ' A second carpet with the same position makes Add throw. The
                                    ' handler below reports it, and the first carpet with that
                                    ' position stays.
                                    ret.Add(newCarpet.Pos, newCarpet)
                                Else
                                    ret.Add(newCarpet.Index.ToString, newCarpet)
                                End If
                            Catch ex As Exception
                                ' The block name is looked up only for the message, so the user
                                ' can find the block that failed.
                                Dim blockName As String = TORTERIOAcTools.getBlockName(TrAct, carpObj, True)
                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    TORTERIOMessaging.MessageAdd2("Fehler beim Auslesen von Teppichblock '" & blockName & "' (" & attPos & "): " & ex.Message)
                                Else
                                    TORTERIOMessaging.MessageAdd2("Error reading carpet block '" & blockName & "' (" & attPos & "): " & ex.Message)
                                End If
                            End Try
                        End If

                    End If
                Next
            End If

        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Unbekannter Fehler beim Auslesen der Teppichblöcke: " & ex.Message)
            Else
                TORTERIOMessaging.MessageAdd2("Unknown error reading carpet blocks: " & ex.Message)
            End If
            ret = Nothing
        Finally
            If carpObj IsNot Nothing Then
                carpObj.Dispose()
                carpObj = Nothing
            End If
            If lock1 IsNot Nothing Then
                lock1.Dispose()
                lock1 = Nothing
            End If
        End Try


        Return ret
    End Function

#End Region

#Region "marking"
    ''' <summary>
    ''' Marks each given point with a circle of radius pRadius on layer pPntLayerName in model
    ''' space. On the first call the layer is created with colour index 1. On later calls every
    ''' model-space object on that layer is erased first, so only the current points stay marked.
    ''' Errors are posted as messages, and the result stays True.
    ''' </summary>
    Public Shared Function markPoint(ByVal Points As List(Of Point3d), ByRef TrAct As Transaction) As Boolean
        Dim ret As Boolean = True
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDB As Database = acDoc.Database
        Dim acLyrTbl As LayerTable = Nothing
        Dim acLyrTblRec As LayerTableRecord = Nothing
        Dim acBlkTbl As BlockTable = Nothing
        Dim acBlkTblRec As BlockTableRecord = Nothing
        Dim lock1 As DocumentLock = Nothing

        Try
            ' The document is locked because model space and possibly the layer table are changed.
            lock1 = acDoc.LockDocument()
            acLyrTbl = TrAct.GetObject(acCurDB.LayerTableId(), OpenMode.ForRead)
            acBlkTbl = TrAct.GetObject(acCurDB.BlockTableId, OpenMode.ForRead)
            ' Model space is opened for write because old marks are erased from it and new circles
            ' appended.
            acBlkTblRec = TrAct.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            If Not acLyrTbl.Has(pPntLayerName) Then

                acLyrTblRec = New LayerTableRecord
                acLyrTblRec.Color = Teigha.Colors.Color.FromColorIndex(ColorMethod.ByAci, 1) 'rot
                acLyrTblRec.Name = pPntLayerName

                ' The layer table was opened for read, so UpgradeOpen is needed before Add.
                acLyrTbl.UpgradeOpen()
                acLyrTbl.Add(acLyrTblRec)
                TrAct.AddNewlyCreatedDBObject(acLyrTblRec, True)
            Else
                Try
                    For Each objJ As ObjectId In acBlkTblRec
                        If TORTERIOAcTools.getLayerNameFromObject(TrAct, objJ) = pPntLayerName Then
                            ' Erasures run inside the caller's transaction and stand only if that
                            ' transaction is committed.
                            objJ.GetObject(OpenMode.ForWrite).Erase()
                        End If
                    Next
                Catch ex As Exception
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("objecte in layer löschen fehler: " & ex.Message)
                    Else
                        TORTERIOMessaging.MessageAdd2("objecte in layer löschen fehler: " & ex.Message)
                    End If

                Finally

                End Try
            End If


            For Each point As Point3d In Points
                Dim centerCirc As Circle = New Circle
                centerCirc.Center = point
                centerCirc.Radius = pRadius
                centerCirc.Layer = pPntLayerName

                acBlkTblRec.AppendEntity(centerCirc)
                TrAct.AddNewlyCreatedDBObject(centerCirc, True)
            Next

        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("mark Points fehler: " & ex.Message)
            Else
                TORTERIOMessaging.MessageAdd2("mark Points error: " & ex.Message)
            End If

        Finally
            If acLyrTbl IsNot Nothing Then
                acLyrTbl.Dispose()
                acLyrTbl = Nothing
            End If
            If acBlkTbl IsNot Nothing Then
                acBlkTbl.Dispose()
                acBlkTbl = Nothing
            End If
            If lock1 IsNot Nothing Then
                lock1.Dispose()
                lock1 = Nothing
            End If
            If acLyrTblRec IsNot Nothing Then
                acLyrTblRec.Dispose()
                acLyrTblRec = Nothing
            End If
            If acBlkTblRec IsNot Nothing Then
                acBlkTblRec.Dispose()
                acBlkTblRec = Nothing
            End If
        End Try


        Return ret
    End Function
#End Region
#Region "Form actions"
    ''' <summary>
    ''' Lets the user build a new cart line interactively. The user picks a cart on the cart layer,
    ''' then picks carpets one by one until the prompt yields nothing. Each accepted carpet adds a
    ''' vertex at its roll-start point and its area to a running total. A carpet that would bring
    ''' the total to or above the cart's area is taken back. The polyline is committed only when at
    ''' least one carpet is kept.
    ''' </summary>
    Friend Shared Function drawNewLine(ByVal Form As F_CARPET_CarpetToCart, ByVal RefData As Dictionary(Of String, String)) As Boolean
        Dim ret As Boolean = True

        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acDB As Database = acDoc.Database
        Dim tr1 As Transaction = Nothing
        Dim lock1 As DocumentLock = Nothing

        Try
            lock1 = acDoc.LockDocument()
            tr1 = acDB.TransactionManager.StartTransaction
            ' Model space is opened for write because the new polyline is appended to it.
            Dim myBtr As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr1, acDoc.Database, OpenMode.ForWrite)

            Dim lineLayerName As String = AppSettings.getSharedInstance.CartLine_Layername
            ' The line layer is created if missing. The check below refuses to draw when the layer
            ' is frozen or its definition cannot be read.
            Dim lineLayerId As ObjectId = TORTERIOAcTools.createLayer(tr1, acDoc.Database, lineLayerName, 7, -1, 0, "", True, True, 0)
            Dim lineLayerDef As LayerTableRecord = TORTERIOAcTools.getLayerDef(tr1, acDB, lineLayerName, OpenMode.ForRead)

            TORTERIOAcConn.AcSetFocus()

            If lineLayerDef IsNot Nothing AndAlso lineLayerDef.IsFrozen = False Then
                ' The line layer is made current, so the polyline is drawn on it.
                acDoc.Database.Clayer = lineLayerId

                Dim drawLine As New Polyline
                Dim areaTotal As Double = 0

                Dim cartNaming As String = AppSettings.getSharedInstance.CartBlockname
                Dim cartAreaName As String = AppSettings.getSharedInstance.AttName_CartArea
                Dim carpNaming As String = AppSettings.getSharedInstance.CarpBlockname
                Dim carpLengthAtt As String = AppSettings.getSharedInstance.AttName_CarpetLength
                Dim carpCoreDiameterAtt As String = AppSettings.getSharedInstance.AttName_CarpetCoreDiameter
                Dim carpTypeAtt As String = AppSettings.getSharedInstance.AttName_CarpetType

                Dim cartArea As Double
                Dim carpLen As Double
                Dim carpCoreDiam As Double
                Dim carpType As String
                Dim formatString As String = "0.000m2"
                Dim attCollection As AttributeCollection

                Dim carpList As New ObjectIdCollection

                ' Prompts for one block with the cart block name. An invalid or erased id means no
                ' cart was picked and the function ends with a message.
                Dim startCartRef As ObjectId = TORTERIOAcTools.selectSingle_byBlockName(tr1, acDoc, cartNaming, "Wagen als Startpunkt wählen: ")

                If startCartRef.IsValid AndAlso startCartRef.IsErased = False Then

                    Dim startCartBlock As BlockReference = tr1.GetObject(startCartRef, OpenMode.ForRead)

                    ' Layer names are compared upper-cased, so the check ignores case.
                    If startCartBlock.Layer.ToUpper = AppSettings.getSharedInstance.CartLayername.ToUpper Then
                        ' The first vertex is the cart's insertion point, which assignCart later
                        ' matches against the line's start point.
                        drawLine.AddVertexAt(drawLine.NumberOfVertices, New Point2d(startCartBlock.Position.X, startCartBlock.Position.Y), 0, 0, 0)
                        attCollection = startCartBlock.AttributeCollection
                        ' Cart area attribute with comma decimals turned into dots. When it is
                        ' missing or 0, every carpet is refused.
                        cartArea = Val(TORTERIOAcTools.BlockRefGetAttValue(tr1, attCollection, cartAreaName).ToString.Replace(",", "."))

                        carpList = New ObjectIdCollection
                        Dim cycInd As Integer = 0
                        Do
                            ' An invalid id, as when the prompt is cancelled, ends the loop below.
                            Dim carpet As ObjectId = TORTERIOAcTools.selectSingle_byBlockNames(tr1, acDoc, carpNaming, "Teppich wählen: ")

                            If carpet.IsValid AndAlso carpet.IsErased = False Then
                                Dim carpBlock As BlockReference = tr1.GetObject(carpet, OpenMode.ForRead)

                                'get attributes
                                Dim posAtt As String = AppSettings.getSharedInstance.AttName_CarpetPos
                                attCollection = carpBlock.AttributeCollection
                                ' The carpet's position text is compared with the keys of the
                                ' form's on-line list.
                                Dim posCarp As String = TORTERIOAcTools.BlockRefGetAttValue(tr1, attCollection, posAtt)

                                attCollection = carpBlock.AttributeCollection
                                ' Carpet length with comma decimals. A value of 0 or less refuses
                                ' the carpet with a message, and the loop returns to the next
                                ' prompt.
                                carpLen = Val(TORTERIOAcTools.BlockRefGetAttValue(tr1, attCollection, carpLengthAtt).ToString.Replace(",", "."))


                                attCollection = startCartBlock.AttributeCollection
                                ' The core diameter is read from the cart block using the carpet
                                ' core-diameter tag, so all carpets of a cart share the cart's
                                ' core.
                                carpCoreDiam = Val(TORTERIOAcTools.BlockRefGetAttValue(tr1, attCollection, carpCoreDiameterAtt).ToString.Replace(",", "."))

                                attCollection = carpBlock.AttributeCollection
                                carpType = TORTERIOAcTools.BlockRefGetAttValue(tr1, attCollection, carpTypeAtt)

                                If carpLen > 0 Then
                                    ' tOnLineCarpList holds the on-line carpets as refreshForm
                                    ' last filled them. A carpet already on a cart line, or picked
                                    ' twice in this run, is refused.
                                    If Form.tOnLineCarpList.ContainsKey(posCarp) = False AndAlso
                                        carpList.Contains(carpet) = False Then

                                        ' Convert2d onto the default plane drops Z. An origin
                                        ' result means no roll-start point was found, and the
                                        ' insertion point is used instead.
                                        Dim rollStartPt = getRollStart(tr1, carpBlock).Convert2d(New Plane())

                                        If rollStartPt.IsEqualTo(Point2d.Origin) = False Then
                                            drawLine.AddVertexAt(drawLine.NumberOfVertices, rollStartPt, 0, 0, 0)
                                        Else
                                            drawLine.AddVertexAt(drawLine.NumberOfVertices, New Point2d(carpBlock.Position.X, carpBlock.Position.Y), 0, 0, 0)
                                        End If

                                        carpList.Add(carpet)
                                        ' The polyline is appended to model space with the first
                                        ' accepted carpet; later carpets only add vertices.
                                        If drawLine.ObjectId.IsNull Then
                                            drawLine.SetDatabaseDefaults()
                                            myBtr.AppendEntity(drawLine)
                                            tr1.AddNewlyCreatedDBObject(drawLine, True)
                                        End If
                                        ' Draw repaints the line, so the user sees each new vertex
                                        ' before the next prompt.
                                        drawLine.Draw()

                                        Dim carpThick As Double = 0
                                        ' Thickness for the carpet type from the reference data,
                                        ' taking the first exact match. An unknown type leaves 0,
                                        ' so only the core counts toward the area.
                                        For Each thickElem As KeyValuePair(Of String, String) In RefData
                                            If carpType = thickElem.Key Then
                                                carpThick = Val(thickElem.Value.Replace(",", "."))
                                                Exit For
                                            End If
                                        Next

                                        ' Same area rule as generateGrid: the rounded diameter,
                                        ' squared and rounded again.
                                        Dim carpArea As Double = Math.Round(carpetDiameter(carpLen, carpCoreDiam, carpThick) ^ 2, 3)
                                        areaTotal += carpArea

                                        ' Example with cart area 1.0 and carpets of 0.4, 0.4 and
                                        ' 0.3: the third raises the total to 1.1, so it is taken
                                        ' off again, leaving 0.8 and reporting 0.2 free. A total
                                        ' exactly equal to the cart area is refused too.
                                        If areaTotal >= cartArea Then
                                            drawLine.RemoveVertexAt(drawLine.NumberOfVertices - 1)
                                            ' The carpet also leaves carpList, so it can be picked
                                            ' again and does not count toward the commit test.
                                            carpList.Remove(carpet)
                                            drawLine.Draw()
                                            areaTotal -= carpArea
                                            Dim cartAreaLeft As Double = cartArea - areaTotal
                                            ' The pattern 0.000m2 prints a value such as 0.200m2,
                                            ' copying the letters as they stand.
                                            acDoc.Editor.WriteMessage(vbLf & "Teppich passt nicht mehr auf Wagen. " & Format(cartAreaLeft, formatString) & " Frei, Teppich: " & Format(carpArea, formatString))
                                        End If

                                        ' The running total is printed after every carpet that
                                        ' passes the length and duplicate checks, whether it was
                                        ' kept or taken back.
                                        acDoc.Editor.WriteMessage(vbLf & "Kumulierte Fläche: " & Format(areaTotal, formatString))

                                    Else
                                        acDoc.Editor.WriteMessage(vbLf & "Teppichblock liegt bereits auf einem Wagen")
                                    End If
                                Else
                                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        TORTERIOMessaging.MessageAdd2("Teppichblock liefert ungültige Länge (<= 0), Funktion abgebrochen!")
                                    Else
                                        TORTERIOMessaging.MessageAdd2("Carpet returns invalid (<=0) length, function canceled")
                                    End If

                                End If

                            Else
                                Exit Do
                            End If
                            ' Caps the picking loop at about ten thousand rounds.
                            If cycInd > 10000 Then
                                Exit Do
                            End If
                            cycInd += 1

                        Loop


                        ' Commit needs at least one kept carpet and a vertex beyond the cart.
                        ' Otherwise the transaction is disposed below and the appended polyline is
                        ' dropped.
                        If carpList.Count > 0 Then
                            If drawLine IsNot Nothing Then
                                If drawLine.NumberOfVertices > 1 Then
                                    tr1.Commit()
                                End If
                            End If

                        End If

                    Else
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Wagen liegt auf falschem Layer")
                        Else
                            TORTERIOMessaging.MessageAdd2("Cart is on wrong layer")
                        End If
                    End If

                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Kein Wagen gewählt, Funktion abgebrochen!")
                    Else
                        TORTERIOMessaging.MessageAdd2("No cart selected, function canceled")
                    End If
                End If

            Else
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Layer ist gefroren oder existiert nicht, Funktion abgebrochen!")
                Else
                    TORTERIOMessaging.MessageAdd2("Layer is frozen or doesn't exist, function canceled")
                End If
            End If

        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Unbekannter Fehler beim Linie Zeichnen aufgetreten: " & ex.Message)
            Else
                TORTERIOMessaging.MessageAdd2("Unknown error while drawing line: " & ex.Message)
            End If

        Finally
            If tr1 IsNot Nothing Then
                tr1.Dispose()
                tr1 = Nothing
            End If
            If lock1 IsNot Nothing Then
                lock1.Dispose()
                lock1 = Nothing
            End If
        End Try
        Return ret
    End Function


    ''' <summary>
    ''' Returns a carpet's roll-start point in drawing coordinates. For a block with an attribute
    ''' found for the tag in RollStartPntAttrName, the block is exploded and the first point entity
    ''' gives the result; without such a point, the attribute's position is used. A block without
    ''' that attribute returns its insertion point.
    ''' </summary>
    Private Shared Function getRollStart(ByRef TrAct As Transaction, ByRef Carpet As BlockReference) As Point3d
        Dim ret As Point3d = Point3d.Origin

        Dim attCollection As AttributeCollection = Carpet.AttributeCollection

        Dim carpetBdef As BlockTableRecord = TORTERIOAcTools.getBlockDef(TrAct, Carpet, OpenMode.ForRead, True)
        Dim rollStartPt As Point3d = Point3d.Origin
        Dim attRollStartPt As AttributeReference = TORTERIOAcTools.BlockRefGetAttRefLike(TrAct, attCollection, RollStartPntAttrName, OpenMode.ForRead)

        If attRollStartPt IsNot Nothing Then

            Dim carpetArray As New DBObjectCollection

            ' Explode yields transformed copies that are not in the database, so a point's
            ' Position is already in drawing coordinates. The copies are disposed right after the
            ' search.
            Carpet.Explode(carpetArray)

            For Each ptC As DBObject In carpetArray
                Dim rxc As Teigha.Runtime.RXClass = ptC.GetRXClass()
                If rxc.DxfName = "POINT" Then
                    rollStartPt = DirectCast(ptC, DBPoint).Position
                    Exit For
                End If
            Next

            For Each ptC As DBObject In carpetArray
                ptC.Dispose()
            Next
            ' A point lying exactly at the origin counts as not found and is replaced by the
            ' attribute's position.
            If rollStartPt = Point3d.Origin Then
                rollStartPt = attRollStartPt.Position
            End If
            ret = rollStartPt
        Else
            ret = Carpet.Position
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Makes the given layer current, prompts for a polyline opened for write, and finds the cart
    ''' at the polyline's start point through assignCart. The transaction is disposed without a
    ''' commit, so nothing changed here stays in the drawing. Any failure, including a polyline
    ''' without a cart at its start, ends in the error message.
    ''' </summary>
    Friend Shared Function editLine(ByVal LayerName As String, ByVal Form As F_CARPET_CarpetToCart) As Boolean
        Dim ret As Boolean = True

        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acDB As Database = acDoc.Database
        Dim tr1 As Transaction = Nothing
        Dim lock1 As DocumentLock = Nothing

        Try
            lock1 = acDoc.LockDocument()

            tr1 = acDB.TransactionManager.StartTransaction
            Dim myBtr As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr1, acDoc.Database, OpenMode.ForWrite)

            Dim lineLayerName As String = LayerName
            Dim lineLayerId As ObjectId = TORTERIOAcTools.createLayer(tr1, acDoc.Database, lineLayerName, 7, -1, 0, "", True, True, 0)
            Dim lineLayerDef As LayerTableRecord = TORTERIOAcTools.getLayerDef(tr1, acDB, lineLayerName, OpenMode.ForRead)

            If lineLayerDef IsNot Nothing AndAlso lineLayerDef.IsFrozen = False Then
                acDoc.Database.Clayer = lineLayerId

                ' Prompts for one object of geometry type AcDbPolyline.
                Dim lineId As ObjectId = TORTERIOAcTools.selectSingle_byGeomName_asID(tr1, acDoc, "Line wählen: ", "AcDbPolyline")
                Dim cartLine As Polyline = tr1.GetObject(lineId, OpenMode.ForWrite)

                Dim cartNaming As String = AppSettings.getSharedInstance.CartBlockname
                Dim cartAreaName As String = AppSettings.getSharedInstance.AttName_CartArea
                Dim carpNaming As String = AppSettings.getSharedInstance.CarpBlockname
                Dim carpLengthAtt As String = AppSettings.getSharedInstance.AttName_CarpetLength
                Dim carpCoreDiameterAtt As String = AppSettings.getSharedInstance.AttName_CarpetCoreDiameter
                Dim carpTypeAtt As String = AppSettings.getSharedInstance.AttName_CarpetType
                Dim formatString As String = "0.00"


                ' Item1 is the cart whose insertion point matches the polyline's start point
                ' within tolerance.
                Dim startCart As myCart = assignCart(AppSettings.getSharedInstance.CartLayername, Form, cartLine.StartPoint, tr1).Item1
                If startCart.ObjID.IsValid AndAlso startCart.ObjID.IsErased = False Then

                    Dim cycInd As Integer = 0
                    Do
                        cycInd += 1
                        If cycInd > 100000 Then
                            Exit Do
                        End If
                    Loop
                End If

            Else
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Layer ist gefroren oder existiert nicht, Funktion abgebrochen!")
                Else
                    TORTERIOMessaging.MessageAdd2("Layer is frozen or doesn't exist, function canceled")
                End If
                ret = False
            End If
        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Unbekannter Fehler beim Linie editieren aufgetreten: " & ex.Message)
            Else
                TORTERIOMessaging.MessageAdd2("Unknown error while editing line: " & ex.Message)
            End If

        Finally
            If tr1 IsNot Nothing Then
                tr1.Dispose()
                tr1 = Nothing
            End If
            If lock1 IsNot Nothing Then
                lock1.Dispose()
                lock1 = Nothing
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Turns a picked carpet block by half a turn through its first angle-type dynamic property and
    ''' moves the matching cart-line vertex with it. The roll-start point is read before and after
    ''' the change, and the first vertex equal to the old point, on any polyline of the cart-line
    ''' layer, is set to the new point. The transaction is committed whether or not a carpet was
    ''' picked. The result is False when none was picked or an error occurred.
    ''' </summary>
    Friend Shared Function rotateCarpet() As Boolean
        Dim ret As Boolean = True

        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acDB As Database = acDoc.Database
        Dim tr1 As Transaction = Nothing
        Dim lock1 As DocumentLock = Nothing

        Try
            lock1 = acDoc.LockDocument()

            tr1 = acDB.TransactionManager.StartTransaction

            Dim carpLayerName As String = AppSettings.getSharedInstance.CarpLayerName
            Dim carpLayerId As ObjectId = CBoxToolsCAD.createLayer(tr1, acDB, carpLayerName, False)
            Dim carpLayerDef As LayerTableRecord = TORTERIOAcTools.getLayerDef(tr1, acDB, carpLayerName, OpenMode.ForRead)

            TORTERIOAcConn.AcSetFocus()

            Dim carpNaming As String = AppSettings.getSharedInstance.CarpBlockname

            'select line, by same layer as cart
            Dim lineSelection As SelectionSet = selectLine(acDoc, False, AppSettings.getSharedInstance.CartLine_Layername)
            ' Set once a vertex has moved, so only one vertex across all lines follows the carpet.
            Dim found As Boolean = False

            Dim carpId As ObjectId = TORTERIOAcTools.selectSingle_byBlockNames(tr1, acDoc, carpNaming, "Teppich wählen: ")


            If carpId.IsValid AndAlso carpId.IsErased = False Then
                Dim carp As BlockReference = tr1.GetObject(carpId, OpenMode.ForWrite)

                Dim prop As DynamicBlockReferenceProperty = Nothing
                ' The first property with angular units is taken, and all other dynamic properties
                ' are left alone.
                For Each propJ As DynamicBlockReferenceProperty In carp.DynamicBlockReferencePropertyCollection
                    If propJ.UnitsType = DynamicBlockReferencePropertyUnitsType.Angular Then
                        prop = propJ
                        Exit For
                    End If
                Next
                ' Read before the angle changes, because it is the point the line vertex sits on
                ' now.
                Dim rollStartPt As Point3d = getRollStart(tr1, carp)


                ' Adding π turns the block by 180 degrees. A block without an angular property
                ' leaves prop as Nothing, and the Catch reports the resulting exception.
                prop.Value = CDbl(prop.Value) + Math.PI
                If lineSelection IsNot Nothing Then
                    For Each lineId As ObjectId In lineSelection.GetObjectIds
                        If lineId.IsValid AndAlso lineId.IsErased = False Then

                            Dim cartLine As Polyline = tr1.GetObject(lineId, OpenMode.ForWrite)

                            'move vertex
                            For k As Integer = 0 To cartLine.NumberOfVertices - 1
                                If cartLine.GetPoint3dAt(k).IsEqualTo(rollStartPt) Then
                                    ' getRollStart is called again after the angle change, so it
                                    ' returns the new roll-start point. Convert2d drops Z for the
                                    ' 2D vertex.
                                    cartLine.SetPointAt(k, getRollStart(tr1, carp).Convert2d(New Plane()))
                                    found = True
                                    Exit For
                                End If
                            Next
                            ' Stops at the first line in which a vertex was moved.
                            If found Then
                                Exit For
                            End If
                        End If
                    Next
                End If

            Else
                ret = False
            End If

            'save data
            tr1.Commit()

        Catch ex As Exception
            ret = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Unbekannter Fehler aufgetreten: " & ex.Message)
            Else
                TORTERIOMessaging.MessageAdd2("Unknown error: " & ex.Message)
            End If
        Finally
            If tr1 IsNot Nothing Then
                tr1.Dispose()
                tr1 = Nothing
            End If
            If lock1 IsNot Nothing Then
                lock1.Dispose()
                lock1 = Nothing
            End If
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Prompts for an insertion point and inserts the configured cart block there on the cart
    ''' layer, which becomes current. Nothing is committed when the point prompt yields no point.
    ''' When the block definition cannot be found, a message is posted, but the layer change is
    ''' still committed.
    ''' </summary>
    Friend Shared Function insertBlock(ByVal Form As F_CARPET_CarpetToCart) As Boolean
        Dim ret As Boolean = True
        Dim cartBlockDef As BlockTableRecord = Nothing
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDB As Database = acDoc.Database
        Dim acCurEd As Editor = acDoc.Editor
        Dim acBlkTbl As BlockTable = Nothing
        Dim trACT As Transaction = Nothing
        Dim lock1 As DocumentLock = Nothing

        Try
            lock1 = acDoc.LockDocument()
            trACT = acDoc.TransactionManager.StartTransaction

            acBlkTbl = trACT.GetObject(acCurDB.BlockTableId, OpenMode.ForRead)

            ' The current space receives the block, so it is opened for write.
            Dim curSpace As BlockTableRecord = trACT.GetObject(acCurDB.CurrentSpaceId, OpenMode.ForWrite)

            TORTERIOAcConn.AcSetFocus()
            Dim dInsPt As Point3d
            ' The commit below sits inside this branch, so a prompt without a point leaves the
            ' drawing unchanged.
            If TORTERIOAcTools.getPoint(acCurEd, "Blockeinfügepunkt wählen", dInsPt) Then

                Dim pscale As Scale3d = New Scale3d(1, 1, 1)
                Dim dRot As Double = 0

                ' The cart layer is created if missing and made current, and its id is also passed
                ' on for the new reference.
                Dim newLayid As ObjectId = TORTERIOAcTools.createLayer(trACT, acCurDB, AppSettings.getSharedInstance.CartLayername, 7, -1, 0, "", True, True, 0)
                acCurDB.Clayer = newLayid

                ' Looks the cart block definition up by name, passing True for both flags. An
                ' invalid or erased id leads to the message below.
                Dim objId As ObjectId = CBoxToolsCAD.getBlockDefByBlockName(AppSettings.getSharedInstance.CartBlockname, True, True, acCurDB, trACT)

                If objId.IsValid AndAlso objId.IsErased = False Then
                    CBoxToolsCAD.insertBlockRef(objId, curSpace, dInsPt, dRot, pscale, newLayid, acCurDB, trACT)
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("DWG des einzufügenden Blocks existiert nicht")
                    Else
                        TORTERIOMessaging.MessageAdd2("Selected DWG for block reference doesn't exist")
                    End If
                End If

                If cartBlockDef IsNot Nothing Then

                    Dim cartBlockRef As BlockReference = Nothing
                    cartBlockRef = New BlockReference(dInsPt, cartBlockDef.ObjectId)
                    curSpace.AppendEntity(cartBlockRef)
                    trACT.AddNewlyCreatedDBObject(cartBlockRef, True)

                    ' Append attributes from the block definition
                    If cartBlockDef.HasAttributeDefinitions() Then
                        For Each attObjId As ObjectId In cartBlockDef
                            Dim attdef As DBObject = trACT.GetObject(attObjId, OpenMode.ForRead)
                            Dim attDefinition As AttributeDefinition = TryCast(attdef, AttributeDefinition)
                            If attDefinition IsNot Nothing Then

                                If Not attDefinition.Constant Then
                                    Dim attributeReference As New AttributeReference()
                                    attributeReference.SetAttributeFromBlock(attDefinition, cartBlockRef.BlockTransform)
                                    attributeReference.Position = attDefinition.Position.TransformBy(cartBlockRef.BlockTransform)
                                    attributeReference.TextString = attDefinition.TextString


                                    cartBlockRef.AttributeCollection.AppendAttribute(attributeReference)
                                    trACT.AddNewlyCreatedDBObject(attributeReference, True)
                                End If
                            End If
                        Next
                    End If
                End If

                trACT.Commit()
            End If
        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler beim Block einfügen" & ex.Message)
            Else
                TORTERIOMessaging.MessageAdd2("Error inserting block" & ex.Message)
            End If
        Finally
            If trACT IsNot Nothing Then
                trACT.Dispose()
                trACT = Nothing
            End If
            If lock1 IsNot Nothing Then
                lock1.Dispose()
                lock1 = Nothing
            End If
        End Try

        Return ret
    End Function
    ''' <summary>
    ''' Sets the view to a carpet, a cart line or a point. Type 'Carpet' looks ObjName up in
    ''' CarpList, 'Line' parses it as an integer key of LineList, and 'Point' uses Point. These
    ''' lookups run before the Try, so an unknown key or a non-numeric line name throws to the
    ''' caller. Any other Type gives the default 2-by-2 view at the origin.
    ''' </summary>
    Friend Shared Function zoomToObject(ByVal Type As String,
                                        Optional ByVal CarpList As SortedList(Of String, myCarpet) = Nothing,
                                        Optional ByVal LineList As SortedList(Of Integer, myLine) = Nothing,
                                        Optional ByVal ObjName As String = "",
                                        Optional ByVal Point As Point3d = Nothing) As Boolean
        Dim ret As Boolean = True
        ' Default view size, kept for points and lines. Only a carpet sets its own size from its
        ' extents.
        Dim height As Double = 2
        Dim width As Double = 2
        Dim viewTarget As Point3d
        Dim objId As New ObjectId

        Select Case Type
            Case "Point"
                viewTarget = Point
            Case "Line"
                objId = LineList(Integer.Parse(ObjName)).ObjID
            Case "Carpet"
                objId = CarpList(ObjName).ObjID
        End Select

        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acDB As Database = acDoc.Database
        Dim lock1 As DocumentLock = Nothing
        Dim trAct As Transaction = Nothing
        Dim acCurEd As Editor = acDoc.Editor
        Dim layoutMgr As LayoutManager = Nothing
        Dim view As ViewTableRecord = Nothing
        Try
            lock1 = acDoc.LockDocument()
            trAct = acDB.TransactionManager.StartTransaction
            layoutMgr = LayoutManager.Current
            ' Model space is made the current layout first, so the view is set where the carpets
            ' and lines are.
            layoutMgr.CurrentLayout = "model"


            Dim carpet As BlockReference = Nothing
            Dim line As Polyline = Nothing

            Select Case Type
                Case "Carpet"
                    ' TryCast leaves carpet as Nothing when the id is not a block reference, and
                    ' then the default view is used.
                    carpet = TryCast(trAct.GetObject(objId, OpenMode.ForRead), BlockReference)
                Case "Line"
                    line = TryCast(trAct.GetObject(objId, OpenMode.ForRead), Polyline)
            End Select


            view = New ViewTableRecord()

            If Not carpet Is Nothing Then
                Dim ptMax As Point3d = carpet.GeometricExtents().MaxPoint()
                Dim ptMin As Point3d = carpet.GeometricExtents().MinPoint()

                Dim ptCenter As New Point3d((ptMax.X + ptMin.X) / 2, (ptMax.Y + ptMin.Y) / 2, 0)
                ' The carpet fills pZoomConst of the view. Extents of 2 by 1 give a view of about
                ' 2.857 by 1.429.
                height = (ptMax.Y - ptMin.Y) / pZoomConst
                width = (ptMax.X - ptMin.X) / pZoomConst

                viewTarget = ptCenter

                ' Highlight marks the object on screen, and nothing in this method removes the
                ' mark.
                carpet.Highlight()
            ElseIf Not line Is Nothing Then

                ' A line is shown at its start point, the cart end, with the default view size.
                viewTarget = line.StartPoint()

                line.Highlight()

            End If

            view.Height = height
            view.Width = width
            view.Target = viewTarget
            ' Target is the drawing point looked at, and CenterPoint is measured from it, so the
            ' origin centres the view on the target.
            view.CenterPoint = Point2d.Origin

            acCurEd.SetCurrentView(view)

            trAct.Commit()

        Catch ex As Exception
            ret = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler beim Zoomen: " & ex.Message & ". Funktion abgebrochen")
            Else
                TORTERIOMessaging.MessageAdd2("Zoom error: " & ex.Message & ". function aborted")
            End If
        Finally
            If trAct IsNot Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
            If lock1 IsNot Nothing Then
                lock1.Dispose()
                lock1 = Nothing
            End If
            If view IsNot Nothing Then
                view.Dispose()
                view = Nothing
            End If

        End Try


        Return ret
    End Function
    ''' <summary>
    ''' Rebuilds every form list from the drawing in one transaction: cart lines with their start
    ''' carts, carpets on and off lines, carpets on several carts, empty vertices, carts without a
    ''' line, and the area grid. It also writes the cart number and vertex index into each carpet on
    ''' a line, and these writes persist through the commit at the end. Form is ByRef and replaced
    ''' when missing or disposed.
    ''' </summary>
    Friend Shared Sub refreshForm(ByRef Form As F_CARPET_CarpetToCart, ByVal LineLayer As String)
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acDB As Database = acDoc.Database
        Dim tr1 As Transaction = Nothing
        Dim bWorked As Boolean = True
        Dim selPolySet As SelectionSet = Nothing
        Dim selCartLines As New SortedList(Of Integer, myLine)


        Try
            If Form Is Nothing OrElse Form.IsDisposed Then
                Form = New F_CARPET_CarpetToCart
            End If
            ' Shown modeless, so the user can keep working in the drawing while the form is open.
            If Form.Visible = False Then
                Application.ShowModelessDialog(Form)
            End If

            selCartLines = New SortedList(Of Integer, myLine)
            tr1 = acDB.TransactionManager.StartTransaction


            ' All polylines on LineLayer, or Nothing when there are none.
            selPolySet = selectLine(acDoc, False, LineLayer)

            Dim cartLayerName As String = AppSettings.getSharedInstance.CartLayername
            Dim nextID As Integer = 0
            Dim cartID As Integer
            Dim cartSelection As SortedList(Of String, myCart) = New SortedList(Of String, myCart)
            Dim cartStartPt As Point3d = Point3d.Origin
            If selPolySet IsNot Nothing Then
                For Each lineId As ObjectId In selPolySet.GetObjectIds

                    If lineId.IsValid AndAlso lineId.IsErased = False Then
                        Dim cartLine As myLine = Nothing
                        ' Objects that are not polylines come back from TryCast as Nothing and are
                        ' skipped.
                        Dim poly As Polyline = TryCast(tr1.GetObject(lineId, OpenMode.ForRead), Polyline)

                        If poly IsNot Nothing Then
                            Dim initialID As Integer = nextID
                            Dim numberVerts As Integer = poly.NumberOfVertices()
                            ' Item1 is the cart whose insertion point matches the line's start
                            ' point within the global point tolerance, Nothing when no cart does;
                            ' such a line is left out.
                            Dim startCart As myCart = assignCart(cartLayerName, Form, poly.StartPoint, tr1)?.Item1

                            If startCart IsNot Nothing AndAlso startCart.ObjID.IsValid AndAlso startCart.ObjID.IsErased = False Then
                                ' A cart ID that is not an integer throws here and aborts the
                                ' whole refresh through the outer Catch, without a commit.
                                cartID = Integer.Parse(startCart.ID)
                            Else
                                Continue For
                            End If

                            ' Built with the counter value taken before this object, the vertex
                            ' count, the polyline id and the start cart.
                            cartLine = New myLine(initialID, lineId, numberVerts, startCart)
                        Else
                            Continue For
                        End If

                        ' Lines are keyed by cart ID. A second line from a cart with the same ID
                        ' is dropped with a command-line message, and only the first one is
                        ' evaluated.
                        If selCartLines.ContainsKey(cartID) = False Then
                            selCartLines.Add(cartID, cartLine)
                        Else
                            TORTERIOAcConn.AcSendMessage("Fehler: Mehrere Wagen/Linien mit Wagen ID '" & cartID & "'", True, False, True)
                        End If

                    End If
                    ' nextID counts the selected objects not skipped above, so a line's Index is
                    ' its place among them, not among the accepted lines.
                    nextID += 1
                Next
            End If

            ' With the origin as start point, every cart ends up in Item2, the full cart list used
            ' below for empty carts. A cart inserted exactly at the origin would be Item1 instead
            ' and missing from that list.
            Dim cartTuple As Tuple(Of myCart, SortedList(Of String, myCart)) = assignCart(cartLayerName, Form, cartStartPt, tr1)
            If cartTuple IsNot Nothing Then
                cartSelection = cartTuple.Item2
            End If

            Dim offLineCarpets As SortedList(Of String, myCarpet) = New SortedList(Of String, myCarpet)


            ' All form lists are emptied first, so they reflect only the current drawing.
            Form.LB_Lines.Items.Clear()
            Form.LSTV_Carpets.Items.Clear()
            Form.tOnLineCarpList.Clear()
            Form.tOnMultLineCarpList.Clear()
            Form.tOffLineCarpetList.Clear()
            Form.tAllCarpList.Clear()
            Form.tEmptyCarts.Clear()
            Form.tLineList.Clear()
            Form.LB_EmptyVerts.Items.Clear()
            ' A blank layer or block-name setting becomes *, and semicolons become commas, the
            ' same filter form selectLine uses.
            Dim carpLayerFilter As String = "*"
            If String.IsNullOrWhiteSpace(AppSettings.getSharedInstance.CarpLayerName) = False Then
                carpLayerFilter = AppSettings.getSharedInstance.CarpLayerName.Replace(";", ",")
            End If
            Dim carpNameFilter As String = "*"
            If String.IsNullOrWhiteSpace(AppSettings.getSharedInstance.CarpBlockname) = False Then
                carpNameFilter = AppSettings.getSharedInstance.CarpBlockname.Replace(";", ",")
            End If

            Dim selCarpets As ObjectIdCollection = TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(acDoc.Editor, tr1, carpNameFilter, carpLayerFilter, True, False, "")
            Dim carpRef As String = Form.TXT_SheetPath.Text
            Dim carpRefData As New Dictionary(Of String, String)
            If String.IsNullOrWhiteSpace(carpRef) = False Then
                If My.Computer.FileSystem.FileExists(carpRef) Then
                    ' A sheet that cannot be read gives an empty dictionary, so the grids below
                    ' are skipped with a 'no base values' message. tRefData is replaced only when
                    ' a path is set and the file exists; otherwise the form keeps its previous
                    ' data.
                    carpRefData = If(extractSheet(carpRef), New Dictionary(Of String, String))
                    Form.tRefData = carpRefData
                End If
            End If

            ' Without any cart line, every carpet counts as off-line and is handled in the Else
            ' branch.
            If selCartLines.Count > 0 Then
                Form.tLineList = selCartLines

                Dim carpList As New SortedList(Of String, myCarpet)
                Dim carpListMult As New SortedList(Of String, myCarpet)
                Dim emptyVertList As New List(Of Point3d)
                ' When no carpets are found, only an error message is posted and the cart lines
                ' are not evaluated.
                If selCarpets IsNot Nothing AndAlso selCarpets.Count > 0 Then
                    Dim cycindex As Integer = 0
                    Dim multiCartKeys As String = ""

                    'loop lines and assign carpets
                    For Each lineJ As KeyValuePair(Of Integer, myLine) In selCartLines

                        Dim intersects As New SortedList(Of Integer, myPtObjPair)
                        Dim nonIntersects As New SortedList(Of Integer, myPtObjPair)

                        ' cycindex counts lines, so 1 marks the first line, both for seeding the
                        ' off-line list and for clearing the grid.
                        cycindex += 1

                        Form.LB_Lines.Items.Add(lineJ.Value.Cart.ID)

                        ' getIntersects runs twice per line, once for each list. Line.Empty is
                        ' kept free of duplicates, so the second run adds no vertex.
                        intersects = getIntersects(tr1, lineJ.Value, selCarpets).Item1
                        nonIntersects = getIntersects(tr1, lineJ.Value, selCarpets).Item2
                        ' Off-line carpets are read without writing attributes, so they keep
                        ' whatever cart number and position their blocks already carry.
                        Dim offLineCarpList As SortedList(Of String, myCarpet) = readObjects(tr1, nonIntersects, carpRefData)

                        ' offLineCarpets ends up holding the carpets that are off every line. It
                        ' is seeded from the first line's off-line list and then cut down to the
                        ' keys that are also off each later line. Example: carpets A, B, C, with A
                        ' on cart 1 and B on cart 2, leave {B, C} and then {C}.
                        If cycindex = 1 Then
                            offLineCarpets = offLineCarpList
                        End If
                        Dim possKeysToDel As New List(Of KeyValuePair(Of String, myCarpet))
                        For Each val As KeyValuePair(Of String, myCarpet) In offLineCarpets
                            possKeysToDel.Add(val)
                        Next

                        Dim possKeysToDelFiltered As KeyValuePair(Of String, myCarpet)() = possKeysToDel.ToArray
                        ' Walks a copy backwards, because removing entries from offLineCarpets
                        ' while enumerating it would throw.
                        For i As Integer = possKeysToDelFiltered.GetUpperBound(0) To 0 Step -1
                            Dim valI As KeyValuePair(Of String, myCarpet) = possKeysToDelFiltered(i)
                            If offLineCarpList.ContainsKey(valI.Key) = False Then
                                offLineCarpets.Remove(valI.Key)
                            End If
                        Next

                        ' Carpets on this line are read with attribute updates on, so this cart's
                        ' number and each carpet's vertex index are written into the blocks.
                        Dim carpListNew As SortedList(Of String, myCarpet) = readObjects(tr1,
                                                                                         intersects,
                                                                                         carpRefData,
                                                                                         Integer.Parse(lineJ.Value.Cart.ID),
                                                                                         True,
                                                                                         Form)

                        For Each valI As KeyValuePair(Of String, myCarpet) In carpListNew
                            Try

                                ' The first cart to claim a position keeps it in carpList. Later
                                ' claims go to carpListMult and the form's multi list, and their
                                ' keys are collected for one summary box after the loop.
                                If carpList.ContainsKey(valI.Key) = False Then
                                    carpList.Add(valI.Key, valI.Value)
                                Else
                                    If carpListMult.ContainsKey(valI.Key) = False Then
                                        carpListMult.Add(valI.Key, valI.Value)

                                        Form.tOnMultLineCarpList.Add(valI.Key.ToString, valI.Value)
                                    End If
                                    multiCartKeys &= valI.Key & ","
                                    TORTERIOAcConn.AcSendMessage("Wagen zu Teppich Verbindungen ... offensichtlich Strukturfehler, ein Teppich auf mehreren Wagen" & vbNewLine & "Key: " & valI.Key, True, False, True)
                                End If
                            Catch ex As Exception
                                ' Any exception while merging is treated as a duplicate claim and
                                ' reported the same way.
                                multiCartKeys &= valI.Key & ","
                                TORTERIOAcConn.AcSendMessage("Wagen zu Teppich Verbindungen ... offensichtlich Strukturfehler, ein Teppich auf mehreren Wagen" & vbNewLine & "Key: " & valI.Key, True, False, True)
                            End Try
                        Next

                        For Each valI As KeyValuePair(Of Integer, myPtObjPair) In intersects
                            ' An intersect whose block was erased or whose id is invalid counts as
                            ' an empty vertex at its stored position.
                            If valI.Value.ObjID.IsErased OrElse valI.Value.ObjID.IsValid = False Then
                                emptyVertList.Add(valI.Value.Position)
                            End If
                        Next
                        ' The grid needs a configured cart-area tag and reference data. Otherwise
                        ' the no-reference hint is shown and this line gets no grid rows.
                        If String.IsNullOrWhiteSpace(AppSettings.getSharedInstance.AttName_CartArea) = False Then
                            Dim firstLine As Boolean = False
                            If cycindex = 1 Then
                                firstLine = True
                            End If
                            If carpRefData IsNot Nothing AndAlso carpRefData.Count > 0 Then

                                ' firstLine clears the grid only for the first line, so all lines
                                ' stack into one grid in cart-ID order.
                                If generateGrid(lineJ, carpListNew, carpRefData, Form, firstLine) = False Then
                                    ' The hint's visibility is set for every line, so after the
                                    ' loop it reflects the last line's result only.
                                    Form.TB_NoRefData.Visible = True

                                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        TORTERIOMessaging.MessageAdd2("Flächenrechnung abgebrochen: ungültiger Teppich")
                                    Else
                                        TORTERIOMessaging.MessageAdd2("Area calculation canceled: invalid carpet")
                                    End If
                                Else
                                    Form.TB_NoRefData.Visible = False
                                End If
                            Else
                                Form.TB_NoRefData.Visible = True
                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    TORTERIOMessaging.MessageAdd2("Flächenrechnung abgebrochen: Keine Teppichgrundwerte gefunden", Nothing, TORTERIOMessaging.MsgTypes.Errors)
                                Else
                                    TORTERIOMessaging.MessageAdd2("Area calculation canceled: no base carpet values found", Nothing, TORTERIOMessaging.MsgTypes.Errors)
                                End If
                            End If

                        Else
                            Form.TB_NoRefData.Visible = True
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOMessaging.MessageAdd2("Keine Wagenfläche angegeben")
                            Else
                                TORTERIOMessaging.MessageAdd2("No cart area provided")
                            End If
                        End If

                        For Each cartLineVertJEmpty As Point3d In lineJ.Value.Empty
                            ' A vertex already collected, for example from an erased intersect, is
                            ' not added again.
                            If emptyVertList.Contains(cartLineVertJEmpty) = False Then
                                emptyVertList.Add(cartLineVertJEmpty)
                            End If
                        Next
                    Next

                    ' One message box lists every key found on more than one cart, each followed
                    ' by a comma.
                    If Not String.IsNullOrEmpty(multiCartKeys) Then
                        MsgBox("Wagen zu Teppich Verbindungen ... offensichtlich Strukturfehler, ein Teppich auf mehreren Wagen" & vbNewLine & "Keys: " & multiCartKeys)
                    End If

                    Dim multiLineCarpObjIdColl As New ObjectIdCollection
                    ' carpList holds each position once, from the first line that claimed it.
                    For Each carpI As myCarpet In carpList.Values
                        If String.IsNullOrWhiteSpace(carpI.Pos) = False Then

                            ' A position seen twice here goes to the multi list. Carpets on several
                            ' carts stay in the on-line list too, so they are listed orange.
                            If Form.tOnLineCarpList.ContainsKey(carpI.Pos) = False Then
                                Form.tOnLineCarpList.Add(carpI.Pos, carpI)
                            Else
                                Form.tOnMultLineCarpList.Add(carpI.Pos, carpI)
                                multiLineCarpObjIdColl.Add(carpI.ObjID)
                            End If

                            If Form.tAllCarpList.ContainsKey(carpI.Pos) = False Then
                                Form.tAllCarpList.Add(carpI.Pos, carpI)
                            End If

                        End If
                    Next

                    If emptyVertList.Count > 0 Then
                        Form.LB_EmptyVerts.Items.Clear()
                        ' The empty-vertex list is filled only when there is at least one point.
                        For Each pI As Point3d In emptyVertList
                            Form.LB_EmptyVerts.Items.Add(pI)
                        Next

                        ' A cart's insertion point is vertex 0 of its line and is reported as
                        ' empty by getIntersects, so it is removed here. Remove takes out only the
                        ' first equal entry.
                        For Each cartJ As myCart In cartSelection.Values
                            If Form.LB_EmptyVerts.Items.Contains(cartJ.Position) Then
                                Form.LB_EmptyVerts.Items.Remove(cartJ.Position)
                            End If
                        Next
                    End If

                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Keine Teppiche auf Layer '" & carpLayerFilter & "' gefunden")
                    Else
                        TORTERIOMessaging.MessageAdd2("Could not find carpets on layer '" & carpLayerFilter & "' found")
                    End If
                End If

            Else
                'show all carpet blocks from layer
                Dim allCarpets As New SortedList(Of Integer, myPtObjPair)
                ' Without cart lines, every carpet on the carpet layers is read as off-line, keyed
                ' 0, 1, 2 …. readObjects again keeps only those with a position and a type.
                allCarpets = getAllCarpets(tr1, selCarpets)
                offLineCarpets = readObjects(tr1, allCarpets, carpRefData)
            End If


            'carpets not on lines
            Dim offLineCarpObjIdColl As New ObjectIdCollection
            ' Off-line carpets are keyed by position, or by object-id text when the position is
            ' blank. Each key and each object id is added once.
            For Each carpI As myCarpet In offLineCarpets.Values
                If String.IsNullOrWhiteSpace(carpI.Pos) = False Then
                    If Form.tAllCarpList.ContainsKey(carpI.Pos) = False Then
                        Form.tAllCarpList.Add(carpI.Pos, carpI)
                    End If
                    If Form.tOffLineCarpetList.ContainsKey(carpI.Pos) = False Then
                        Form.tOffLineCarpetList.Add(carpI.Pos, carpI)
                    End If
                    If offLineCarpObjIdColl.Contains(carpI.ObjID) = False Then
                        offLineCarpObjIdColl.Add(carpI.ObjID)
                    End If
                Else
                    If Form.tAllCarpList.ContainsKey(carpI.ObjID.ToString) = False Then
                        Form.tAllCarpList.Add(carpI.ObjID.ToString, carpI)
                    End If
                    If Form.tOffLineCarpetList.ContainsKey(carpI.ObjID.ToString) = False Then
                        Form.tOffLineCarpetList.Add(carpI.ObjID.ToString, carpI)
                    End If
                    If offLineCarpObjIdColl.Contains(carpI.ObjID) = False Then
                        offLineCarpObjIdColl.Add(carpI.ObjID)
                    End If
                End If
            Next


            ' One header-less details column, as wide as the list minus the scroll bar, is created
            ' on the first refresh only.
            If Form.LSTV_Carpets.Columns.ContainsKey("Carpets") = False Then
                Form.LSTV_Carpets.Columns.Add("Carpets", "Teppiche", Form.LSTV_Carpets.Width - SystemInformation.VerticalScrollBarWidth, System.Windows.Forms.HorizontalAlignment.Left, "")
                Form.LSTV_Carpets.View = System.Windows.Forms.View.Details
                Form.LSTV_Carpets.HeaderStyle = ColumnHeaderStyle.None
            End If

            ' tAllCarpList is sorted by key text, so the list shows carpets in text order, with 10
            ' before 9.
            For Each carpI As KeyValuePair(Of String, myCarpet) In Form.tAllCarpList
                ' The item text and its first sub-item both hold the key.
                Dim listI As New ListViewItem(carpI.Key)
                listI.SubItems.Add(carpI.Key)

                ' Every listed carpet missing from the on-line list is shown red, a carpet on
                ' several carts orange.
                If Form.tOnLineCarpList.ContainsKey(carpI.Key) = False Then
                    listI.BackColor = System.Drawing.Color.FromArgb(255, 128, 128)
                Else
                    If Form.tOnMultLineCarpList.ContainsKey(carpI.Key) Then
                        listI.BackColor = System.Drawing.Color.Orange
                    End If
                End If
                Form.LSTV_Carpets.Items.Add(listI)
            Next

            ' Carts without a line keyed by their ID are listed as empty with the suffix (leer). A
            ' cart key that is not an integer throws here and aborts the refresh.
            For Each cartI As KeyValuePair(Of String, myCart) In cartSelection
                If Form.tLineList.ContainsKey(Integer.Parse(cartI.Key)) = False Then
                    If Form.tEmptyCarts.ContainsKey(cartI.Key) = False Then
                        Form.tEmptyCarts.Add(cartI.Key, cartI.Value)
                        Form.LB_Lines.Items.Add(cartI.Key & " (leer)")
                    End If
                End If
            Next


            If bWorked Then
                ' The commit keeps the cart-number and position values readObjects wrote. After an
                ' exception the transaction is only disposed, and those writes are rolled back.
                tr1.Commit()
            End If
            ' Brought to the front after the commit, so the form sits above the drawing.
            Form.BringToFront()
        Catch ex As Exception

            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Unbekannter Fehler beim Aktualisieren: " & ex.Message, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Unknown refresh error: " & ex.Message, Nothing)
            End If

        Finally
            If tr1 IsNot Nothing Then
                tr1.Dispose()
                tr1 = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Redraws both kinds of warning hatch in one transaction: type 1 for off-line carpets and type
    ''' 2 for carpets on several carts. Each warningSymbol call first clears its own layer, so an
    ''' empty collection skips the call and leaves the old symbols of that kind in place.
    ''' </summary>
    Friend Shared Sub refreshHatch(ByVal OffLine As ObjectIdCollection, ByVal MultiLine As ObjectIdCollection)
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acDB As Database = acDoc.Database
        Dim tr1 As Transaction = Nothing

        Try
            tr1 = acDoc.TransactionManager.StartTransaction

            If OffLine.Count > 0 Then
                'mark offline carpets
                warningSymbol(OffLine, 1, tr1, 1)
            End If

            If MultiLine.Count > 0 Then
                'mark multiline carpets
                warningSymbol(MultiLine, 2, tr1, 1)
            End If

            ' warningSymbol works inside this transaction instead of committing its own, so both
            ' kinds of symbol are saved together here.
            tr1.Commit()
        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Unbekannter Fehler beim Aktualisieren der Markierungen: " & ex.Message)
            Else
                TORTERIOMessaging.MessageAdd2("Unknown error while refreshing markers: " & ex.Message)
            End If

        Finally
            If tr1 IsNot Nothing Then
                tr1.Dispose()
                tr1 = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Erases every model-space object on either warning layer, then regenerates the display.
    ''' </summary>
    Friend Shared Sub deleteHatch()
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acDB As Database = acDoc.Database
        Dim tr1 As Transaction = Nothing
        Dim warningSymLayerDouble As String = AppSettings.getSharedInstance.WarnSymLayerDouble
        Dim warningSymLayerMissing As String = AppSettings.getSharedInstance.WarnSymLayerMissing

        Dim lock1 As DocumentLock = Nothing
        Try
            tr1 = acDoc.TransactionManager.StartTransaction

            lock1 = acDoc.LockDocument()
            Dim myBtr As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr1, acDB, OpenMode.ForWrite)

            'delete objects in layer
            For Each objJ As ObjectId In myBtr
                If TORTERIOAcTools.getLayerNameFromObject(tr1, objJ) = warningSymLayerDouble Or
                    TORTERIOAcTools.getLayerNameFromObject(tr1, objJ) = warningSymLayerMissing Then
                    ' Each object is opened for write to erase it, and the erasures take effect
                    ' with the commit.
                    objJ.GetObject(OpenMode.ForWrite).Erase()
                End If
            Next

            tr1.Commit()

        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Unbekannter Fehler beim Löschen der Markierungen: " & ex.Message)
            Else
                TORTERIOMessaging.MessageAdd2("Unknown error while deleting markers: " & ex.Message)
            End If
        Finally
            If tr1 IsNot Nothing Then
                tr1.Dispose()
                tr1 = Nothing
            End If
            If lock1 IsNot Nothing Then
                lock1.Dispose()
                lock1 = Nothing
            End If
        End Try
        ' REGEN is sent after the transaction and lock are released, so the display is redrawn
        ' once the erasures are committed.
        TORTERIOAcConn.AcSendCommand("_REGEN" & vbCr)
    End Sub

    ''' <summary>
    ''' Hatches each carpet block in ObjIDColl on a warning layer chosen by SymType: 1 uses the
    ''' missing-carpet layer with colour index 30, and 2 the double-carpet layer with 41. All
    ''' model-space objects on that layer are erased first. Hatches from each exploded block are
    ''' copied onto the layer with a user pattern turned 45 degrees against the block. Returns False
    ''' for another SymType, a blank layer setting or an error. A passed transaction is left for the
    ''' caller to commit.
    ''' </summary>
    Friend Shared Function warningSymbol(ByVal ObjIDColl As ObjectIdCollection, ByVal SymType As Integer, Optional ByRef TrAct As Transaction = Nothing, Optional ByVal SymStyle As Integer = 1) As Boolean
        Dim ret As Boolean = True

        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acDB As Database = acDoc.Database
        Dim warningSymLayer As String = ""
        Dim warningSymLayerColor As Short

        Dim ownTransaction As Boolean = False
        If SymType = 1 Then

            warningSymLayer = AppSettings.getSharedInstance.WarnSymLayerMissing
            warningSymLayerColor = 30
        ElseIf SymType = 2 Then
            warningSymLayer = AppSettings.getSharedInstance.WarnSymLayerDouble
            warningSymLayerColor = 41
        End If

        If String.IsNullOrWhiteSpace(warningSymLayer) = False Then
            Dim lock1 As DocumentLock = Nothing
            Try
                lock1 = acDoc.LockDocument()
                ' ownTransaction records who commits: only a transaction started here is committed
                ' at the end.
                If TrAct Is Nothing Then
                    TrAct = acDB.TransactionManager.StartTransaction
                    ownTransaction = True
                End If

                Dim myBtr As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, acDB, OpenMode.ForWrite)
                ' The layer is created if missing with the chosen colour, and its id is given to
                ' every hatch.
                Dim warnSymLayerId As ObjectId = TORTERIOAcTools.createLayer(TrAct, acDB, warningSymLayer, warningSymLayerColor, -1, 0, "", True, True, 0)

                'delete objects in layer
                For Each objJ As ObjectId In myBtr
                    ' Clearing the layer first makes each call replace the previous symbols of
                    ' this kind instead of stacking new ones.
                    If TORTERIOAcTools.getLayerNameFromObject(TrAct, objJ) = warningSymLayer Then
                        objJ.GetObject(OpenMode.ForWrite).Erase()
                    End If
                Next


                For Each carpId As ObjectId In ObjIDColl
                    Dim carpBlock As BlockReference = TrAct.GetObject(carpId, OpenMode.ForRead)

                    Dim etColl As DBObjectCollection = New DBObjectCollection()


                    ' An explode failure is reported and the next carpet still gets its hatch. A
                    ' failure opening the block above ends the whole call instead.
                    Try
                        carpBlock.Explode(etColl)
                        For Each et As Entity In etColl
                            ' Only objects whose type is exactly Hatch are kept. Everything else
                            ' from the explode is disposed, since it was never added to the
                            ' database.
                            If et.[GetType]().Equals(GetType(Teigha.DatabaseServices.Hatch)) Then
                                Dim hat As Teigha.DatabaseServices.Hatch = CType(et, Teigha.DatabaseServices.Hatch)
                                ' Colour, linetype and lineweight are set ByLayer, so the hatch
                                ' takes the warning layer's colour.
                                hat.Color = Teigha.Colors.Color.FromColorIndex(ColorMethod.ByLayer, 256)
                                hat.Linetype = SymbolUtilityServices.LinetypeByLayerName
                                hat.LineWeight = Teigha.DatabaseServices.LineWeight.ByLayer
                                hat.LayerId = warnSymLayerId
                                hat.SetHatchPattern(HatchPatternType.UserDefined, "_USER")
                                ' Example: a block rotated by 90 degrees gets pattern lines at 135
                                ' degrees.
                                hat.PatternAngle = carpBlock.Rotation + (45 / 180 * Math.PI)
                                hat.PatternScale = 0.15
                                ' The fill is recomputed after pattern, angle and scale have been
                                ' changed.
                                hat.EvaluateHatch(True)
                                myBtr.AppendEntity(hat)
                                TrAct.AddNewlyCreatedDBObject(hat, True)
                                hat.Associative = False

                            Else
                                et.Dispose()
                            End If

                        Next
                    Catch ex As Exception
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Unbekannter Fehler beim Löschen der Markierungen: " & ex.Message)
                        Else
                            TORTERIOMessaging.MessageAdd2("Unknown error while deleting markers: " & ex.Message)
                        End If
                    End Try
                Next

            Catch ex As Exception
                ret = False
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Unbekannter 'WarningSymbol' Fehler: " & ex.Message)
                Else
                    TORTERIOMessaging.MessageAdd2("Unknown 'WarningSymbol' error: " & ex.Message)
                End If
            Finally

                If lock1 IsNot Nothing Then
                    lock1.Dispose()
                    lock1 = Nothing
                End If
            End Try
            ' The commit runs after the lock is released and only for a transaction started here.
            If ownTransaction = True Then
                TrAct.Commit()
            End If
        Else
            ret = False
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Writes the grid into the workbook at Path, creating the file if it is missing, on a sheet
    ''' named pSheetName: header texts in row 1 and cell values from row 2 on. An existing sheet of
    ''' that name is deleted when Overwrite is set; otherwise the first free name among
    ''' TeppichWagen(1), TeppichWagen(2) … is used. Returns False and posts a message on any error.
    ''' </summary>
    Friend Shared Function exportDGV(ByRef Path As String, ByVal Grid As DataGridView, ByVal Overwrite As Boolean) As Boolean
        Dim ret As Boolean = True
        Dim sheetname As String = pSheetName
        Dim xlFile As New FileInfo(Path)
        Dim p As ExcelPackage = Nothing

        Try
            Dim wshToDel As ExcelWorksheet = Nothing
            p = New ExcelPackage(xlFile)

            ' see if there is a worksheet with the given name
            For Each sheet As ExcelWorksheet In p.Workbook.Worksheets
                If sheet.Name = sheetname Then
                    wshToDel = sheet
                    Exit For
                End If
            Next

            If wshToDel IsNot Nothing Then

                If Overwrite = True Then
                    p.Workbook.Worksheets.Delete(wshToDel)
                Else
                    ' find a free sheet name
                    For i As Integer = 1 To 10000
                        sheetname = pSheetName & "(" & i.ToString & ")"
                        Try
                            ' The first name for which the lookup returns Nothing or throws is the
                            ' one used.
                            If p.Workbook.Worksheets(sheetname) Is Nothing Then
                                Exit For
                            End If
                        Catch ex As Exception
                            Exit For
                        End Try
                    Next
                End If
            End If

            ' Only the sheet at index 1 is checked, and the check runs after any deletion above.
            If p.Workbook.Worksheets.Count > 0 Then 'check if worksheet is empty (delete if so)
                Dim wshDimStart As OfficeOpenXml.ExcelAddressBase = p.Workbook.Worksheets(1).Dimension
                If wshDimStart Is Nothing Then
                    p.Workbook.Worksheets.Delete(1)
                End If

            End If

            Dim wsh As ExcelWorksheet = p.Workbook.Worksheets.Add(sheetname)
            Dim col As Integer = 1
            For Each colI As DataGridViewColumn In Grid.Columns
                wsh.Cells(1, col).Value = colI.HeaderText
                col += 1
            Next
            Dim j As Integer = 2
            ' Rows are copied in display order, sum rows included, using each cell's raw value;
            ' the red styling is not exported.
            For Each rowI As DataGridViewRow In Grid.Rows
                Dim k As Integer = 1
                For Each cellI As DataGridViewCell In rowI.Cells
                    wsh.Cells(j, k).Value = cellI.Value
                    k += 1
                Next
                j += 1
            Next
            p.Save()
        Catch ex As Exception
            ret = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Unbekannter Export Fehler: " & ex.Message)
            Else
                TORTERIOMessaging.MessageAdd2("Unknown export error: " & ex.Message)
            End If
        Finally
            ' Disposing the package releases the file whether or not Save ran.
            If p IsNot Nothing Then p.Dispose()
        End Try
        Return ret
    End Function
#End Region
    ''' <summary>
    ''' Cart line as refreshForm records it: the polyline, the cart at its start, and the vertices
    ''' without a carpet that getIntersects collects.
    ''' </summary>
    Public Class myLine
        ''' <summary>
        ''' Counter value refreshForm gave the line when reading the selection.
        ''' </summary>
        Private pIndex As Integer
        Private pObjID As ObjectId
        ''' <summary>
        ''' Vertex count when the line was read, the cart vertex included.
        ''' </summary>
        Private pVertices As Integer
        Private pIntersects As Integer
        Private pPoints As KeyValuePair(Of Point3d, ObjectId)
        ''' <summary>
        ''' Cart found at the polyline's start point; its ID keys the line in refreshForm.
        ''' </summary>
        Private pCart As myCart
        ''' <summary>
        ''' Vertices with no carpet. getIntersects adds to it without duplicates, and refreshForm
        ''' lists them.
        ''' </summary>
        Private pEmpty As New List(Of Point3d)

        Public Sub New(ByVal Index As Integer, ByVal ObjID As ObjectId, ByVal Vertices As Integer, ByVal Cart As myCart, Optional ByVal Intersects As Integer = 0)
            pIndex = Index
            pObjID = ObjID
            pVertices = Vertices
            pIntersects = Intersects
            pCart = Cart
        End Sub

        Public Property Index As Integer
            Get
                Return pIndex
            End Get
            Set(value As Integer)
                pIndex = value
            End Set
        End Property

        Public Property ObjID As ObjectId
            Get
                Return pObjID
            End Get
            Set(value As ObjectId)
                pObjID = value
            End Set
        End Property

        Public Property Vertices As Integer
            Get
                Return pVertices
            End Get
            Set(value As Integer)
                pVertices = value
            End Set
        End Property

        Public Property Intersects As Integer
            Get
                Return pIntersects
            End Get
            Set(value As Integer)
                pIntersects = value
            End Set
        End Property


        Public Property Points As KeyValuePair(Of Point3d, ObjectId)
            Get
                Return pPoints
            End Get
            Set(value As KeyValuePair(Of Point3d, ObjectId))
                pPoints = value
            End Set
        End Property

        Public Property Cart As myCart
            Get
                Return pCart
            End Get
            Set(value As myCart)
                pCart = value
            End Set
        End Property

        Public Property Empty As List(Of Point3d)
            Get
                Return pEmpty
            End Get
            Set(value As List(Of Point3d))
                pEmpty = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' One carpet block as readObjects reads it: attribute values plus where the carpet sits on a
    ''' cart.
    ''' </summary>
    Public Class myCarpet
        Private pName As String
        Private pLength As Double
        Private pWidth As Double
        ''' <summary>
        ''' Position attribute text, used as the carpet's key by readObjects and refreshForm.
        ''' </summary>
        Private pPos As String
        Private pCore As String
        ''' <summary>
        ''' Key the carpet had in the list passed to readObjects: the vertex index for a line
        ''' carpet, a running count otherwise.
        ''' </summary>
        Private pIndex As Integer
        Private pObjID As ObjectId
        ''' <summary>
        ''' Cart number passed to readObjects, 0 for carpets read off any line.
        ''' </summary>
        Private pCart As Integer
        ''' <summary>
        ''' Same value as Index. For a line carpet this is its vertex, usually from 1 on, since
        ''' vertex 0 sits on the cart.
        ''' </summary>
        Private pPosOnCart As Integer
        ''' <summary>
        ''' Thickness text from the reference data with a dot as decimal sign, empty when the type
        ''' is unknown.
        ''' </summary>
        Private pThick As String
        ''' <summary>
        ''' Every block attribute by tag. generateGrid turns each one into a grid column.
        ''' </summary>
        Private pAttributes As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Public Sub New(ByVal Name As String,
                       ByVal Length As Double,
                       ByVal Pos As String,
                       ByVal Core As String,
                       ByVal Thick As String,
                       ByVal Index As Integer,
                       ByVal ObjID As ObjectId,
                       ByVal Cart As Integer,
                       ByVal PosOnCart As Integer,
                       Optional ByVal Attributes As Dictionary(Of String, String) = Nothing)
            pName = Name
            pLength = Length
            pWidth = Width
            pIndex = Index
            pPos = Pos
            pCore = Core
            pObjID = ObjID
            pCart = Cart
            pThick = Thick
            pPosOnCart = PosOnCart
            ' Without a dictionary, the empty one from the field initialiser stays, so Attributes
            ' is not Nothing after construction.
            If Attributes IsNot Nothing Then
                pAttributes = Attributes
            End If

        End Sub

        Public Property Name As String
            Get
                Return pName
            End Get
            Set(value As String)
                pName = value
            End Set
        End Property

        Public Property Length As Double
            Get
                Return pLength
            End Get
            Set(value As Double)
                pLength = value
            End Set
        End Property

        Public Property Width As Double
            Get
                Return pWidth
            End Get
            Set(value As Double)
                pWidth = value
            End Set
        End Property

        Public Property Index As Integer
            Get
                Return pIndex
            End Get
            Set(value As Integer)
                pIndex = value
            End Set
        End Property

        Public Property Pos As String
            Get
                Return pPos
            End Get
            Set(value As String)
                pPos = value
            End Set
        End Property

        Public Property Core As String
            Get
                Return pCore
            End Get
            Set(value As String)
                pCore = value
            End Set
        End Property

        Public Property Thickness As String
            Get
                Return pThick
            End Get
            Set(value As String)
                pThick = value
            End Set
        End Property

        Public Property ObjID As ObjectId
            Get
                Return pObjID
            End Get
            Set(value As ObjectId)
                pObjID = value
            End Set
        End Property

        Public Property Cart As Integer
            Get
                Return pCart
            End Get
            Set(value As Integer)
                pCart = value
            End Set
        End Property

        Public Property PosOnCart As Integer
            Get
                Return pPosOnCart
            End Get
            Set(value As Integer)
                pPosOnCart = value
            End Set
        End Property

        Public Property Attributes As Dictionary(Of String, String)
            Get
                Return pAttributes
            End Get
            Set(value As Dictionary(Of String, String))
                pAttributes = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Settings for this module, kept in the application's user settings and saved after every
    ''' accepted change.
    ''' </summary>
    Public Class AppSettings

#Region "Constants"
        ''' <summary>
        ''' Characters refused in names. The filter set below lacks * and ?, so layer and block
        ''' filters may hold wildcards, and neither set refuses commas.
        ''' </summary>
        Friend Shared DisallowedCharForNAMES As String = "\/|:;*""'=?<>"
        Friend Shared DisallowedCharForFILTER As String = "\/|:;""'=<>"
#End Region

#Region "Singleton"
        Private Shared pSharedInstance As AppSettings = Nothing

        ''' <summary>
        ''' Created on first access and then shared by all callers. No lock guards the creation.
        ''' </summary>
        Friend Shared ReadOnly Property getSharedInstance As AppSettings
            Get
                If pSharedInstance Is Nothing Then
                    pSharedInstance = New AppSettings()
                End If
                Return pSharedInstance
            End Get
        End Property
#End Region

#Region "Props"


        ''' <summary>
        ''' These attributes let a property grid show each setting with its German name and
        ''' description under one category.
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Wagen-Block Layername")>
        <System.ComponentModel.Description("Name des Layers, auf welchem Wagen-Blöcke eingefügt werden/sind.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property CartLayername As String
            Get
                ' Layer filter for assignCart, the layer of inserted carts, and the layer
                ' drawNewLine requires for a start cart.
                Return My.Settings.CarpetToCart___CartBlockLayerName
            End Get
            Set(value As String)
                ' The value is trimmed before the check. A value holding any refused character is
                ' rejected with a message box, and the stored setting stays unchanged.
                If value.Trim.IndexOfAny(DisallowedCharForNAMES) < 0 Then
                    My.Settings.CarpetToCart___CartBlockLayerName = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Layername (nicht erlaubt: " & DisallowedCharForNAMES & ")")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Wagen-Linienzug Layername")>
        <System.ComponentModel.Description("Name des Layers, auf welchem die Linienzüge von Wagen-Block zu Teppichblöcken erstellt/gefiltert werden.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property CartLine_Layername As String
            Get
                ' Layer of cart polylines: refreshForm and rotateCarpet collect lines on it, and
                ' drawNewLine draws on it.
                Return My.Settings.CarpetToCart___CartLineLayerName
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForNAMES) < 0 Then
                    My.Settings.CarpetToCart___CartLineLayerName = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Layername (nicht erlaubt: " & DisallowedCharForNAMES & ")")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Wagen-Blockname")>
        <System.ComponentModel.Description("Name des Blocks, der für Wagen verwendet wird.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property CartBlockname As String
            Get
                ' Block name drawNewLine prompts for and insertBlock inserts.
                Return My.Settings.CarpetToCart___CartBlockName
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForNAMES) < 0 Then
                    My.Settings.CarpetToCart___CartBlockName = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Blockname (nicht erlaubt: " & DisallowedCharForNAMES & ")")
                End If
            End Set
        End Property


        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Wagen-ID Attributname")>
        <System.ComponentModel.Description("Name des Attributs, das für Wagen-IDs verwendet wird.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property AttName_CartID As String
            Get
                ' Tag read by assignCart for the cart ID. refreshForm parses the value as an
                ' integer.
                Return My.Settings.CarpetToCart___AttNameCartID
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForNAMES) < 0 Then
                    My.Settings.CarpetToCart___AttNameCartID = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in ID (nicht erlaubt: " & DisallowedCharForNAMES & ")")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Wagen-Fläche(m²) Attributname")>
        <System.ComponentModel.Description("Name des Attributs, das für Wagenflächen verwendet wird.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property AttName_CartArea As String
            Get
                ' Tag of the cart's area value. When it is blank, refreshForm builds no grid.
                Return My.Settings.CarpetToCart___AttNameCartArea
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForNAMES) < 0 Then
                    My.Settings.CarpetToCart___AttNameCartArea = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Fläche (nicht erlaubt: " & DisallowedCharForNAMES & ")")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Teppich-Kerndurchmesser(cm) Attributname")>
        <System.ComponentModel.Description(" Name des Attributs, das für Kerndurchmesser verwendet wird.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property AttName_CarpetCoreDiameter As String
            Get
                ' Tag read from the cart block for the core diameter, both in assignCart and in
                ' drawNewLine.
                Return My.Settings.CarpetToCart___AttNameCarpetCoreDiameter
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForNAMES) < 0 Then
                    My.Settings.CarpetToCart___AttNameCarpetCoreDiameter = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Kerndurchmesser (nicht erlaubt: " & DisallowedCharForNAMES & ")")
                End If
            End Set
        End Property


        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Teppich-Block Layername Filter")>
        <System.ComponentModel.Description("Name der Layer, auf welchem Teppich-Blöcke eingefügt sind.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property CarpLayerName As String
            Get
                ' Layer filter for the carpet selection in refreshForm. Semicolons there become
                ' commas.
                Return My.Settings.CarpetToCart___CarpetBlockLayerName
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForFILTER) < 0 Then
                    My.Settings.CarpetToCart___CarpetBlockLayerName = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Layername (nicht erlaubt: " & DisallowedCharForFILTER & ")")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Teppich-Blockname Filter")>
        <System.ComponentModel.Description("Name der Blöcke, die für Teppiche verwendet werden.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property CarpBlockname As String
            Get
                ' Block-name filter for the carpet selection and for the carpet prompts.
                Return My.Settings.CarpetToCart___CarpetBlockName
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForFILTER) < 0 Then
                    My.Settings.CarpetToCart___CarpetBlockName = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Blockname (nicht erlaubt: " & DisallowedCharForFILTER & ")")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Teppich-Typ Attributname")>
        <System.ComponentModel.Description("Name des Attributs, das für Teppich-Typen verwendet wird.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property AttName_CarpetType As String
            Get
                ' Tag whose value is looked up by exact text in the reference data to find the
                ' thickness.
                Return My.Settings.CarpetToCart___AttNameCarpetType
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForNAMES) < 0 Then
                    My.Settings.CarpetToCart___AttNameCarpetType = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Attributname (nicht erlaubt: " & DisallowedCharForNAMES & ")")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Teppich-Position Attributname")>
        <System.ComponentModel.Description("Name des Attributs, das für Teppich-Positionen verwendet wird.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property AttName_CarpetPos As String
            Get
                ' Tag giving the carpet's key. readObjects ignores carpets without it.
                Return My.Settings.CarpetToCart___AttNameCarpetPos
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForNAMES) < 0 Then
                    My.Settings.CarpetToCart___AttNameCarpetPos = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Attributname (nicht erlaubt: " & DisallowedCharForNAMES & ")")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Teppich-Länge Attributname")>
        <System.ComponentModel.Description("Name des Attributs, das für Teppich-Längen verwendet wird.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property AttName_CarpetLength As String
            Get
                ' Tag holding the roll length. Comma decimals are accepted.
                Return My.Settings.CarpetToCart___AttNameCarpetLength
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForNAMES) < 0 Then
                    My.Settings.CarpetToCart___AttNameCarpetLength = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Attributname (nicht erlaubt: " & DisallowedCharForNAMES & ")")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Teppich-Wagennummer Attributname")>
        <System.ComponentModel.Description("Name des Attributs, das für die zugehörige Wagennummer verwendet wird.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property AttName_CarpetCartNumber As String
            Get
                ' Tag into which readObjects writes the cart number.
                Return My.Settings.CarpetToCart___AttNameCarpetCartNumber
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForNAMES) < 0 Then
                    My.Settings.CarpetToCart___AttNameCarpetCartNumber = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Attributname (nicht erlaubt: " & DisallowedCharForNAMES & ")")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Teppich-WagenPosition Attributname")>
        <System.ComponentModel.Description("Name des Attributs, das für die Teppichreihenfolge im Wagen verwendet wird.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property AttName_CarpetCartPosition As String
            Get
                ' Tag into which readObjects writes the vertex index on the cart line.
                Return My.Settings.CarpetToCart___AttNameCarpetCartPosition
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForNAMES) < 0 Then
                    My.Settings.CarpetToCart___AttNameCarpetCartPosition = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Attributname (nicht erlaubt: " & DisallowedCharForNAMES & ")")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Doppelte Teppiche Warnungs-Symbol Layername")>
        <System.ComponentModel.Description("Name des Layers, auf welchem Warnungen eingefügt werden für Teppiche auf mehreren Wagen.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property WarnSymLayerDouble As String
            Get
                ' Layer for the type-2 warning hatches, cleared by deleteHatch as well.
                Return My.Settings.CarpetToCart___CarpetDoubleWarningLayerName
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForNAMES) < 0 Then
                    My.Settings.CarpetToCart___CarpetDoubleWarningLayerName = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Layername (nicht erlaubt: " & DisallowedCharForNAMES & ")")
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DefaultValue("")>
        <System.ComponentModel.DisplayName("Fehlende Teppiche Warnungs-Symbol Layername")>
        <System.ComponentModel.Description("Name des Layers, auf welchem Warnungen eingefügt werden für Teppiche ohne Wagen.")>
        <System.ComponentModel.Category("Grundeinstellungen")>
        Public Property WarnSymLayerMissing As String
            Get
                ' Layer for the type-1 warning hatches, cleared by deleteHatch as well.
                Return My.Settings.CarpetToCart___CarpetMissingWarningLayerName
            End Get
            Set(value As String)
                If value.Trim.IndexOfAny(DisallowedCharForNAMES) < 0 Then
                    My.Settings.CarpetToCart___CarpetMissingWarningLayerName = value
                    My.Settings.Save()
                Else
                    MsgBox("Ungültige Zeichen in Layername (nicht erlaubt: " & DisallowedCharForNAMES & ")")
                End If
            End Set
        End Property
#End Region
    End Class

    ''' <summary>
    ''' Object id with a stored position. getAllCarpets and getIntersects store the block's
    ''' insertion point here.
    ''' </summary>
    Public Class myPtObjPair
        Private pObjID As ObjectId
        Private pPosition As Point3d

        Public Sub New(ByVal Position As Point3d, ByVal ObjID As ObjectId)
            pObjID = ObjID
            pPosition = Position
        End Sub

        Public Property ObjID As ObjectId
            Get
                Return pObjID
            End Get
            Set(value As ObjectId)
                pObjID = value
            End Set
        End Property

        Public Property Position As Point3d
            Get
                Return pPosition
            End Get
            Set(value As Point3d)
                pPosition = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Cart block as assignCart reads it: the attribute texts for core, area and ID, its object id
    ''' and its insertion point.
    ''' </summary>
    Public Class myCart
        ''' <summary>
        ''' Texts are kept as read, and callers parse them with commas turned into dots.
        ''' </summary>
        Private pCore As String
        Private pArea As String
        Private pID As String
        Private pObjID As ObjectId
        Private pPosition As Point3d

        Public Sub New(ByVal Core As String, ByVal Area As String, ByVal ID As String, ByVal ObjID As ObjectId, ByVal Position As Point3d)
            pCore = Core
            pArea = Area
            pID = ID
            pObjID = ObjID
            pPosition = Position
        End Sub

        Public Property Core As String
            Get
                Return pCore
            End Get
            Set(value As String)
                pCore = value
            End Set
        End Property

        Public Property Area As String
            Get
                Return pArea
            End Get
            Set(value As String)
                pArea = value
            End Set
        End Property

        Public Property ID As String
            Get
                Return pID
            End Get
            Set(value As String)
                pID = value
            End Set
        End Property

        Public Property ObjID As ObjectId
            Get
                Return pObjID
            End Get
            Set(value As ObjectId)
                pObjID = value
            End Set
        End Property

        Public Property Position As Point3d
            Get
                Return pPosition
            End Get
            Set(value As Point3d)
                pPosition = value
            End Set
        End Property

    End Class
End Class
