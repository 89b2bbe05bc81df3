' A dialog that matches carpet objects in a drawing to cart lines on the layer named in the shared
' settings. It shows carpets, lines and empty points in lists and a result grid, and exports the
' grid to Excel. Most buttons first check that the layer name is set, then hand the form or its
' public lists to helpers such as refreshForm, drawNewLine and zoomToObject. Selecting in the line
' list or the carpet list colours the matching grid rows, found through the carpet key in column
' 5. The import and export paths are restored on load and saved on close, but only when they name
' an existing file.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

Friend Class F_CARPET_CarpetToCart
    ''' <summary>
    ''' Carpets attached to a cart line, keyed by the carpet's Pos text. Their Cart number is
    ''' compared with the cart picked in LB_Lines, and a carpet missing here is shown red in the
    ''' carpet list and goes to the single hatch set.
    ''' </summary>
    Public tOnLineCarpList As New SortedList(Of String, myCarpet)
    ''' <summary>
    ''' Carpets lying on more than one cart line, keyed by Pos. They are shown orange in the carpet
    ''' list and sent to refreshHatch as the second collection.
    ''' </summary>
    Public tOnMultLineCarpList As New SortedList(Of String, myCarpet)
    Public tOffLineCarpetList As New SortedList(Of String, myCarpet)
    ''' <summary>
    ''' Every carpet keyed by Pos. It is the source for the carpet list when both filter boxes are
    ''' checked, and zoomToObject looks up the selected carpet here.
    ''' </summary>
    Public tAllCarpList As New SortedList(Of String, myCarpet)
    ''' <summary>
    ''' Cart lines keyed by number. B_ZoomLine_Click parses the LB_Lines text into an integer to
    ''' look a line up here.
    ''' </summary>
    Public tLineList As New SortedList(Of Integer, myLine)
    ''' <summary>
    ''' Carts keyed by their number text, looked up with the "(leer)" suffix removed from the
    ''' LB_Lines entry. Their Position is used as the zoom target.
    ''' </summary>
    Public tEmptyCarts As New SortedList(Of String, myCart)
    ''' <summary>
    ''' Passed to drawNewLine. A refresh empties it but keeps the same instance.
    ''' </summary>
    Public tRefData As New Dictionary(Of String, String)

    ''' <summary>
    ''' Titles the form after the running assembly and binds the property grid to the shared
    ''' settings object, so edits in the grid change the same instance the buttons read. A stored
    ''' path is restored only if its file still exists. Setting TXT_SheetPath.Text raises
    ''' TextChanged, so a restored import path starts a full refresh while the form loads.
    ''' </summary>
    Private Sub Form_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Text = System.Reflection.Assembly.GetExecutingAssembly().GetName.Name
        PG_Settings.SelectedObject = AppSettings.getSharedInstance

        Dim baseValuesFullFileName As String = My.Settings.CarpetToCart___ExcelBaseValuesFullFileName
        Dim exportFullFileName As String = My.Settings.CarpetToCart___ExcelExportFullFileName

        If Not String.IsNullOrWhiteSpace(baseValuesFullFileName) Then
            If My.Computer.FileSystem.FileExists(baseValuesFullFileName) Then
                TXT_SheetPath.Text = baseValuesFullFileName
            End If
        End If

        If Not String.IsNullOrWhiteSpace(exportFullFileName) Then
            If My.Computer.FileSystem.FileExists(exportFullFileName) Then
                TXT_ExportPath.Text = exportFullFileName
            End If
        End If

    End Sub
    ''' <summary>
    ''' A box that is blank or names a file that does not exist leaves the previously stored path
    ''' unchanged. The path that is kept is then written to disk.
    ''' </summary>
    Private Sub Form_Closing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim newBaseValuesFullFileName As String = TXT_SheetPath.Text
        Dim newExportFullFileName As String = TXT_ExportPath.Text

        If Not String.IsNullOrWhiteSpace(newBaseValuesFullFileName) Then
            If My.Computer.FileSystem.FileExists(newBaseValuesFullFileName) Then
                My.Settings.CarpetToCart___ExcelBaseValuesFullFileName = newBaseValuesFullFileName
            End If
        End If
        If Not String.IsNullOrWhiteSpace(newExportFullFileName) Then
            If My.Computer.FileSystem.FileExists(newExportFullFileName) Then
                My.Settings.CarpetToCart___ExcelExportFullFileName = newExportFullFileName
            End If
        End If
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Lets the user pick an .xlsx workbook to import. The result of extractSheet only decides
    ''' whether the pick is accepted. When it is Nothing, the old path stays and nothing is
    ''' refreshed; otherwise writing the box raises TextChanged and triggers a refresh.
    ''' </summary>
    Private Sub B_BrowseImport_Click(sender As Object, e As EventArgs) Handles B_BrowseImport.Click

        ' Messages added during this handler get IDs above this mark, so the check at the end
        ' shows only the messages that are new.
        Dim startMsgID As Long = TORTERIOMessaging.MessagesLastID()

        ' Fallback start folder when the current path is blank or its folder no longer exists.
        Dim initDir As String = "c:\"

        If Not String.IsNullOrWhiteSpace(TXT_SheetPath.Text) Then
            Dim tmpDirPath As String = System.IO.Path.GetDirectoryName(TXT_SheetPath.Text)
            If My.Computer.FileSystem.DirectoryExists(tmpDirPath) Then
                initDir = tmpDirPath
            End If
        End If

        Dim openFileBrowser As New OpenFileDialog() With {
            .Filter = "Excel File|*.xlsx",
            .FilterIndex = 1,
            .InitialDirectory = initDir,
            .Multiselect = False
        }

        If openFileBrowser.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim newSheetPath As String = openFileBrowser.FileName
            Dim tmpRefData As Dictionary(Of String, String) = extractSheet(newSheetPath)
            If tmpRefData IsNot Nothing Then
                TXT_SheetPath.Text = openFileBrowser.FileName
            End If

        End If

        If startMsgID < TORTERIOMessaging.MessagesLastID() Then TORTERIOMessaging.MessagesShow(startMsgID)

    End Sub

    ''' <summary>
    ''' Rebuilds the form from the drawing. It empties the carpet, line and reference collections
    ''' and the result grid, lets refreshForm fill them from the cart-line layer, and then
    ''' regenerates the drawing so display changes show. With no layer name, it reports the problem
    ''' in a message box and in the message log, in German or English depending on
    ''' LanguageCodeShort.
    ''' </summary>
    Private Sub B_Refresh_Click(sender As Object, e As EventArgs) Handles B_Refresh.Click
        Dim startMsgID As Long = TORTERIOMessaging.MessagesLastID()
        tOnLineCarpList.Clear()
        tAllCarpList.Clear()
        tLineList.Clear()
        If Not tRefData Is Nothing Then tRefData.Clear()
        DGV_Result.Rows.Clear()
        DGV_Result.Columns.Clear()
        Dim tmpCartLayerName As String = AppSettings.getSharedInstance.CartLine_Layername
        If Not String.IsNullOrWhiteSpace(tmpCartLayerName) Then
            refreshForm(Me, AppSettings.getSharedInstance.CartLine_Layername)
            ' The trailing carriage return completes the command as if Enter had been pressed.
            TORTERIOAcConn.AcSendCommand("_REGEN" & vbCr)
        Else
            MsgBox("Kein Wagen-Linien-Layername definiert")
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Kein Wagen-Linien-Layername definiert")
            Else
                TORTERIOMessaging.MessageAdd2("No cart-line-layer defined")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs a refresh before drawNewLine so it works on the current state, and again afterwards so
    ''' the lists and grid include the new line.
    ''' </summary>
    Private Sub B_DrawLine_Click(sender As Object, e As EventArgs) Handles B_DrawLine.Click
        Dim startMsgID As Long = TORTERIOMessaging.MessagesLastID()
        Dim tmpCartLayerName As String = AppSettings.getSharedInstance.CartLine_Layername

        If Not String.IsNullOrWhiteSpace(tmpCartLayerName) Then
            refreshForm(Me, AppSettings.getSharedInstance.CartLine_Layername)
            drawNewLine(Me, tRefData)
            refreshForm(Me, AppSettings.getSharedInstance.CartLine_Layername)
        Else
            MsgBox("Kein gültiger Wert für Wagen-Linienzug Layername in den Grundeinstellungen. Funktion abgebrochen.")
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Kein gültiger Wert für Wagen-Linienzug Layername in den Grundeinstellungen. Funktion abgebrochen.")
            Else
                TORTERIOMessaging.MessageAdd2("No valid value for cart-line layername in settings. Function canceled")
            End If
        End If

        If startMsgID < TORTERIOMessaging.MessagesLastID() Then TORTERIOMessaging.MessagesShow(startMsgID)
    End Sub
    ''' <summary>
    ''' Same layer-name guard as the other buttons. The line editing itself is left to editLine,
    ''' which gets the layer name and the form.
    ''' </summary>
    Private Sub B_Edit_Click(sender As Object, e As EventArgs)
        Dim startMsgID As Long = TORTERIOMessaging.MessagesLastID()
        Dim tmpCartLayerName As String = AppSettings.getSharedInstance.CartLine_Layername

        If Not String.IsNullOrWhiteSpace(tmpCartLayerName) Then
            editLine(AppSettings.getSharedInstance.CartLine_Layername, Me)
        Else
            MsgBox("Kein gültiger Wert für Wagen-Linienzug Layername in den Grundeinstellungen. Funktion abgebrochen.")
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Kein gültiger Wert für Wagen-Linienzug Layername in den Grundeinstellungen. Funktion abgebrochen.")
            Else
                TORTERIOMessaging.MessageAdd2("No valid value for cart-line layername in settings. Function canceled")
            End If
        End If

        If startMsgID < TORTERIOMessaging.MessagesLastID() Then TORTERIOMessaging.MessagesShow(startMsgID)

    End Sub
    ''' <summary>
    ''' Zooms to the picked empty vertex. The selected LB_EmptyVerts item is cast straight to
    ''' Point3d, so that list must hold Point3d values.
    ''' </summary>
    Private Sub B_ZoomPt_Click(sender As Object, e As EventArgs) Handles B_ZoomPt.Click
        Dim startMsgID As Long = TORTERIOMessaging.MessagesLastID()
        If LB_EmptyVerts.SelectedIndex >= 0 Then
            If zoomToObject("Point", Nothing, Nothing, "", CType(LB_EmptyVerts.SelectedItem, Point3d)) Then
            Else
            End If
        Else
            MsgBox("Kein gültiger Punkt gewählt. Funktion abgebrochen")
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Kein gültiger Punkt gewählt. Funktion abgebrochen")
            Else
                TORTERIOMessaging.MessageAdd2("No valid point selected, function canceled")
            End If
        End If
        If startMsgID < TORTERIOMessaging.MessagesLastID() Then TORTERIOMessaging.MessagesShow(startMsgID)
    End Sub

    ''' <summary>
    ''' Needs exactly one selected carpet. Its item text is the Pos key that zoomToObject looks up
    ''' in tAllCarpList.
    ''' </summary>
    Private Sub B_ZoomCarp_Click(sender As Object, e As EventArgs) Handles B_ZoomCarp.Click
        Dim startMsgID As Long = TORTERIOMessaging.MessagesLastID()
        If LSTV_Carpets.SelectedIndices.Count = 1 Then
            If zoomToObject("Carpet", tAllCarpList, Nothing, LSTV_Carpets.SelectedItems(0).Text, Nothing) Then
            Else
            End If
        Else
            MsgBox("Kein gültiger Teppich gewählt. Funktion abgebrochen")
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Kein gültiger Teppich gewählt. Funktion abgebrochen")
            Else
                TORTERIOMessaging.MessageAdd2("No valid cart selected, function canceled")
            End If

        End If
        If startMsgID < TORTERIOMessaging.MessagesLastID() Then TORTERIOMessaging.MessagesShow(startMsgID)
    End Sub

    ''' <summary>
    ''' Zooms to the cart picked in LB_Lines. A line number is looked up first; if no such line
    ''' exists, the same number text is tried as an empty cart.
    ''' </summary>
    Private Sub B_ZoomLine_Click(sender As Object, e As EventArgs) Handles B_ZoomLine.Click
        Dim startMsgID As Long = TORTERIOMessaging.MessagesLastID()
        If LB_Lines.SelectedIndex >= 0 Then
            ' Empty carts appear with a "(leer)" suffix. For example, "7 (leer)" becomes "7": if
            ' tLineList has key 7 it zooms to that line, otherwise to the Position of
            ' tEmptyCarts("7").
            Dim tmpKey As String = LB_Lines.SelectedItem.ToString.Replace("(leer)", "").Trim
            If tLineList.ContainsKey(Integer.Parse(tmpKey)) Then
                If zoomToObject("Line", Nothing, tLineList, tmpKey, Nothing) Then
                Else
                End If

            ElseIf tEmptyCarts.ContainsKey(tmpKey) Then
                If zoomToObject("Point", Nothing, Nothing, "", tEmptyCarts(tmpKey).Position) Then
                Else
                End If
            Else
                MsgBox("Wagen nicht gefunden. Funktion abgebrochen")
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Wagen nicht gefunden. Funktion abgebrochen")
                Else
                    TORTERIOMessaging.MessageAdd2("Cart not found, function canceled")
                End If
            End If
        Else
            MsgBox("Kein gültiger Wagen gewählt. Funktion abgebrochen")
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Kein gültiger Teppich gewählt. Funktion abgebrochen")
            Else
                TORTERIOMessaging.MessageAdd2("No valid cart selected, function canceled")
            End If
        End If
        If startMsgID < TORTERIOMessaging.MessagesLastID() Then TORTERIOMessaging.MessagesShow(startMsgID)
    End Sub

    ''' <summary>
    ''' Exports the result grid only when the path ends in .xlsx, in any letter case. The Overwrite
    ''' checkbox is passed on to exportDGV.
    ''' </summary>
    Private Sub B_Export_Click(sender As Object, e As EventArgs) Handles B_Export.Click
        Dim startMsgID As Long = TORTERIOMessaging.MessagesLastID()
        Dim overwrite As Boolean = Me.Check_Overwrite.Checked
        If Not String.IsNullOrWhiteSpace(TXT_ExportPath.Text) AndAlso
            TXT_ExportPath.Text.ToUpper.EndsWith(".XLSX") Then
            exportDGV(TXT_ExportPath.Text, DGV_Result, overwrite)
        Else
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Kein Exportdateiname angegeben (oder ungültiger Name, mit von Typ '.XLSX' sein). Funktion abgebrochen")
            Else
                TORTERIOMessaging.MessageAdd2("No filename defined for export (or invalid filename, has to be of type '.XLSX'), function canceled")
            End If
        End If
        If startMsgID < TORTERIOMessaging.MessagesLastID() Then TORTERIOMessaging.MessagesShow(startMsgID)
    End Sub

    ''' <summary>
    ''' Only fills in the export path. The file is written by B_Export_Click, and the path is
    ''' remembered on close only if the file then exists.
    ''' </summary>
    Private Sub B_BrowseExport_Click(sender As Object, e As EventArgs) Handles B_BrowseExport.Click

        Dim initDir As String = "c:\"

        If Not String.IsNullOrWhiteSpace(TXT_ExportPath.Text) Then
            Dim tmpDirPath As String = System.IO.Path.GetDirectoryName(TXT_ExportPath.Text)
            If My.Computer.FileSystem.DirectoryExists(tmpDirPath) Then
                initDir = tmpDirPath
            End If
        End If

        Dim saveFileBrowser As New SaveFileDialog() With {
            .Filter = "Excel File|*.xlsx",
            .FilterIndex = 1,
            .InitialDirectory = initDir
        }

        If saveFileBrowser.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.TXT_ExportPath.Text = saveFileBrowser.FileName
        End If

    End Sub

    ''' <summary>
    ''' Marks every carpet on the clicked cart. With nothing selected, it falls back to the first
    ''' entry. It clears the old LightSteelBlue marks, sets the mark on each carpet whose Cart
    ''' equals the number, and selects and scrolls to the first match. Any error is logged rather
    ''' than raised.
    ''' </summary>
    Private Sub LB_Lines_MouseClick(sender As Object, e As MouseEventArgs) Handles LB_Lines.MouseClick
        Dim startMsgID As Long = TORTERIOMessaging.MessagesLastID()
        If Me.LB_Lines.Items.Count > 0 Then
            Dim tmpInd As Integer = Me.LB_Lines.SelectedIndex
            If tmpInd < 0 OrElse tmpInd > Me.LB_Lines.Items.Count - 1 Then
                tmpInd = 0
                Me.LB_Lines.SelectedIndex = tmpInd
            End If
            ' MultiSelect is switched on before the selection changes, so SelectedIndexChanged
            ' takes its multi-carpet branch and reads the LightSteelBlue marks.
            Me.LSTV_Carpets.MultiSelect = True
            Me.LSTV_Carpets.SelectedItems.Clear()
            Try
                ' Val reads the leading number and stops at the first character that is not part
                ' of it, so "12 (leer)" gives 12. Text with no leading digits gives 0.
                Dim tmpCartNo As Integer = Val(Me.LB_Lines.SelectedItem.ToString)
                Dim tmpIndList As New List(Of Integer)
                For ind As Integer = 0 To Me.LSTV_Carpets.Items.Count - 1
                    Dim tmpPos As String = Me.LSTV_Carpets.Items.Item(ind).Text
                    If Me.tOnLineCarpList.ContainsKey(tmpPos) Then
                        If Me.tOnLineCarpList(tmpPos).Cart = tmpCartNo Then
                            tmpIndList.Add(ind)
                        End If
                    End If
                Next
                ' The previous cart's marks are cleared before the new ones are set, so only one
                ' cart is ever marked at a time.
                For Each tmpLvItm As ListViewItem In Me.LSTV_Carpets.Items
                    If tmpLvItm.BackColor = Color.LightSteelBlue Then
                        tmpLvItm.BackColor = Color.White
                    End If
                Next
                For Each listInd As Integer In tmpIndList
                    Me.LSTV_Carpets.Items.Item(listInd).BackColor = Color.LightSteelBlue
                Next
                If tmpIndList.Count > 0 Then
                    Me.LSTV_Carpets.Items(tmpIndList(0)).Selected = True
                    Me.LSTV_Carpets.EnsureVisible(tmpIndList(0))
                End If
            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Unbekannter Fehler: " & ex.Message)
                Else
                    TORTERIOMessaging.MessageAdd2("Unknown error: " & ex.Message)
                End If
            Finally

            End Try
        End If
        If startMsgID < TORTERIOMessaging.MessagesLastID() Then TORTERIOMessaging.MessagesShow(startMsgID)
    End Sub

    ''' <summary>
    ''' In single-select mode, HighlightSingle handles the colouring. In multi-select mode, the
    ''' LightSteelBlue marks set by LB_Lines_MouseClick decide which grid rows are tinted.
    ''' </summary>
    Private Sub LSTV_Carpets_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LSTV_Carpets.SelectedIndexChanged
        Dim highlightIDs As New List(Of String)
        If Not Me.LSTV_Carpets.MultiSelect Then
            HighlightSingle()
        Else
            For Each tmpItm As ListViewItem In Me.LSTV_Carpets.Items
                If tmpItm.BackColor = Color.LightSteelBlue Then
                    Dim tmpID As String = tmpItm.Text.ToString
                    If Not highlightIDs.Contains(tmpID) Then highlightIDs.Add(tmpID)
                End If
            Next
            ' Only the BackColor of these style objects is used; they are never assigned to a row.
            Dim onLineCarp As New DataGridViewCellStyle
            Dim offLineCarp As New DataGridViewCellStyle
            onLineCarp.BackColor = Color.FromArgb(255, 242, 204)
            offLineCarp.BackColor = Color.White
            ' Column 5 holds the carpet key. Unmarked rows are reset to white, but rows whose
            ' column 3 reads "Summe:", and rows with an empty column 3, keep their colour, which
            ' preserves total rows.
            For Each tmpRow As DataGridViewRow In Me.DGV_Result.Rows
                If tmpRow.Cells(5).Value IsNot Nothing AndAlso highlightIDs.Contains(tmpRow.Cells(5).Value.ToString) Then
                    tmpRow.DefaultCellStyle.BackColor = onLineCarp.BackColor
                ElseIf tmpRow.Cells(3).Value IsNot Nothing AndAlso tmpRow.Cells(3).Value.ToString.Trim <> "Summe:" Then
                    tmpRow.DefaultCellStyle.BackColor = offLineCarp.BackColor
                End If
            Next
            Me.DGV_Result.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' MouseDown fires before the click changes the selection. Clearing the marks and turning
    ''' MultiSelect off here makes the SelectedIndexChanged that follows use HighlightSingle.
    ''' </summary>
    Private Sub LSTV_Carpets_MouseDown(sender As Object, e As MouseEventArgs) Handles LSTV_Carpets.MouseDown
        For Each tmpLvItm As ListViewItem In Me.LSTV_Carpets.Items
            If tmpLvItm.BackColor = Color.LightSteelBlue Then
                tmpLvItm.BackColor = Color.White
            End If
        Next
        Me.LSTV_Carpets.MultiSelect = False
    End Sub

    Private Sub B_InsertBlock_Click(sender As Object, e As EventArgs) Handles B_InsertBlock.Click
        insertBlock(Me)
    End Sub

    ''' <summary>
    ''' Colours the grid for one selected carpet. If the carpet is on a cart line, the cart is
    ''' selected in LB_Lines and the grid rows of the other carpets on that cart get a light tint.
    ''' The selected carpet's own row gets a second tint. For a carpet on no line, the LB_Lines
    ''' selection is cleared and only its own row is tinted.
    ''' </summary>
    Private Sub HighlightSingle()
        If Me.LSTV_Carpets.Items.Count > 0 Then
            If Me.LSTV_Carpets.MultiSelect Then Me.LSTV_Carpets.MultiSelect = False
            If Me.LSTV_Carpets.SelectedItems.Count > 0 Then
                Dim tmpID As String = Me.LSTV_Carpets.SelectedItems(0).Text
                Dim highlightIDs As New List(Of String)

                If Me.tOnLineCarpList.ContainsKey(tmpID) Then
                    Dim tmpCartID As String = Me.tOnLineCarpList(tmpID).Cart.ToString
                    ' Selecting the cart in code does not raise LB_Lines.MouseClick, so the carpet
                    ' marks are not rebuilt. The match works only if the entry is exactly the cart
                    ' number text, such as "12".
                    If LB_Lines.Items.Contains(tmpCartID) Then Me.LB_Lines.SelectedItem = tmpCartID
                    For Each tmpItm As ListViewItem In Me.LSTV_Carpets.Items
                        Dim ID As String = tmpItm.Text
                        If Me.tOnLineCarpList.ContainsKey(ID) Then
                            If Me.tOnLineCarpList(ID).Cart.ToString = tmpCartID Then
                                ' The selected carpet is left out of this list, so its row skips
                                ' the first branch below and gets the stronger tint.
                                If Not highlightIDs.Contains(ID) AndAlso ID <> tmpID Then highlightIDs.Add(ID)
                            End If
                        End If
                    Next
                Else : Me.LB_Lines.ClearSelected()
                End If
                Dim onLineCarp As New DataGridViewCellStyle
                Dim selectedOnLineCarp As New DataGridViewCellStyle
                Dim offLineCarp As New DataGridViewCellStyle
                onLineCarp.BackColor = Color.FromArgb(255, 242, 204)
                selectedOnLineCarp.BackColor = Color.FromArgb(252, 228, 214)

                offLineCarp.BackColor = Color.White
                For Each tmpRow As DataGridViewRow In Me.DGV_Result.Rows
                    If tmpRow.Cells(5).Value IsNot Nothing AndAlso highlightIDs.Contains(tmpRow.Cells(5).Value.ToString) Then
                        tmpRow.DefaultCellStyle.BackColor = onLineCarp.BackColor
                    ElseIf tmpRow.Cells(5).Value IsNot Nothing AndAlso tmpRow.Cells(5).Value.ToString = tmpID Then
                        tmpRow.DefaultCellStyle.BackColor = selectedOnLineCarp.BackColor
                    ElseIf tmpRow.Cells(3).Value IsNot Nothing AndAlso tmpRow.Cells(3).Value.ToString.Trim <> "Summe:" Then
                        tmpRow.DefaultCellStyle.BackColor = offLineCarp.BackColor
                    End If
                Next
                Me.DGV_Result.Invalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds hatches from two sets of object ids. The first set holds carpets on no cart line,
    ''' meaning in neither on-line list. The second set holds carpets on several lines. Carpets that
    ''' are only in tOnLineCarpList go into neither set. The drawing is then regenerated.
    ''' </summary>
    Private Sub B_HatchReload_Click(sender As Object, e As EventArgs) Handles B_HatchReload.Click
        Dim singleList As New ObjectIdCollection
        Dim multiList As New ObjectIdCollection
        For Each tmpCarp As myCarpet In tAllCarpList.Values
            If Not Me.tOnLineCarpList.ContainsKey(tmpCarp.Pos) AndAlso Not Me.tOnMultLineCarpList.ContainsKey(tmpCarp.Pos) Then
                singleList.Add(tmpCarp.ObjID)
            End If
        Next
        For Each tmpCarp As myCarpet In tOnMultLineCarpList.Values
            multiList.Add(tmpCarp.ObjID)
        Next
        refreshHatch(singleList, multiList)
        TORTERIOAcConn.AcSendCommand("_REGEN" & vbCr)
    End Sub

    Private Sub CHK_CarpNotInCart_CheckedChanged(sender As Object, e As EventArgs) Handles CHK_CarpNotInCart.CheckedChanged
        reloadCarpetList()
    End Sub

    Private Sub CHK_CarpInCart_CheckedChanged(sender As Object, e As EventArgs) Handles CHK_CarpInCart.CheckedChanged
        reloadCarpetList()
    End Sub

    ''' <summary>
    ''' Refills the carpet list from the two filter boxes. With both checked, it shows all carpets,
    ''' red if not on a line and orange if also on several lines. With only "not in cart" checked,
    ''' it shows carpets on no line, all red. With only "in cart" checked, it shows on-line carpets,
    ''' orange when on several. With neither checked, the list stays empty.
    ''' </summary>
    Private Sub reloadCarpetList()
        With Me.LSTV_Carpets
            Dim CarpInCart As Boolean = Me.CHK_CarpInCart.Checked
            Dim CarpNotInCart As Boolean = Me.CHK_CarpNotInCart.Checked
            .Items.Clear()
            If CarpInCart And CarpNotInCart Then
                For Each tmpCarp As myCarpet In Me.tAllCarpList.Values
                    ' Both the item text and its first subitem hold Pos. Other handlers use the
                    ' text as the lookup key.
                    Dim newItm As New ListViewItem(tmpCarp.Pos)
                    newItm.SubItems.Add(tmpCarp.Pos)

                    ' The red test comes first, so a carpet in the multi-line list but not in the
                    ' on-line list is shown red, not orange.
                    If Not Me.tOnLineCarpList.ContainsKey(tmpCarp.Pos) Then
                        newItm.BackColor = Color.FromArgb(255, 128, 128)
                    ElseIf Me.tOnMultLineCarpList.ContainsKey(tmpCarp.Pos) Then
                        newItm.BackColor = Color.Orange
                    End If
                    Me.LSTV_Carpets.Items.Add(newItm)
                Next
            ElseIf Not CarpInCart And CarpNotInCart Then
                For Each tmpCarp As myCarpet In Me.tAllCarpList.Values
                    If Not Me.tOnLineCarpList.ContainsKey(tmpCarp.Pos) _
                        AndAlso Not Me.tOnMultLineCarpList.ContainsKey(tmpCarp.Pos) Then

                        Dim newItm As New ListViewItem(tmpCarp.Pos)
                        newItm.SubItems.Add(tmpCarp.Pos)
                        If Not Me.tOnLineCarpList.ContainsKey(tmpCarp.Pos) Then
                            newItm.BackColor = Color.FromArgb(255, 128, 128)
                        ElseIf Me.tOnMultLineCarpList.ContainsKey(tmpCarp.Pos) Then
                            newItm.BackColor = Color.Orange
                        End If
                        Me.LSTV_Carpets.Items.Add(newItm)
                    End If
                Next
            ElseIf CarpInCart And Not CarpNotInCart Then
                For Each tmpCarp As myCarpet In Me.tOnLineCarpList.Values
                    Dim newItm As New ListViewItem(tmpCarp.Pos)
                    newItm.SubItems.Add(tmpCarp.Pos)
                    If Me.tOnMultLineCarpList.ContainsKey(tmpCarp.Pos) Then
                        newItm.BackColor = Color.Orange
                    End If
                    Me.LSTV_Carpets.Items.Add(newItm)
                Next
            End If
        End With
    End Sub

    Private Sub B_DeleteHatch_Click(sender As Object, e As EventArgs) Handles B_DeleteHatch.Click
        deleteHatch()
    End Sub

    ''' <summary>
    ''' Keeps calling rotateCarpet until it returns False, so the user can rotate several carpets in
    ''' one go. Messages are shown only once, at the end.
    ''' </summary>
    Private Sub B_RotateCarpet_Click(sender As Object, e As EventArgs) Handles B_RotateCarpet.Click

        Dim startMsgID As Long = TORTERIOMessaging.MessagesLastID()

        Dim askForMore As Boolean = True

        Do While askForMore
            askForMore = rotateCarpet()
        Loop
        If startMsgID < TORTERIOMessaging.MessagesLastID() Then TORTERIOMessaging.MessagesShow(startMsgID)
    End Sub
    ''' <summary>
    ''' Any change to the import path clears the grid and runs a full refresh. This includes
    ''' browsing, restoring the path on load, and each keystroke typed into the box.
    ''' </summary>
    Private Sub TXT_SheetPath_TextChanged(sender As Object, e As EventArgs) Handles TXT_SheetPath.TextChanged
        DGV_Result.Rows.Clear()
        DGV_Result.Columns.Clear()
        B_Refresh_Click(sender, e)
    End Sub
End Class
