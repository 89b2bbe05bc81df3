' Builds paper-space layouts in the active BricsCAD drawing, one per model-space block reference,
' each aimed at its block from a template layout read out of a separate DWG. A refresh selects the
' blocks, measures them and lists them under attribute-based names in tBlockRefList and LB_Blocks,
' and an import reads each template layout's paper and chosen viewport into pLayoutDict and
' LB_Layouts. Selecting a block runs fitsOnPaper, which preselects the template that leaves the
' least unused viewport area. createLayout then clones that template's viewports, centres and
' turns them on the block, and freezeVPLayers freezes the template's frozen layers in them. Every
' handler collects messages from tMsgId onward and shows them in one batch at its end.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports System.Reflection
Partial Friend Class F_CARPET_BlockToLayout
    ''' <summary>
    ''' Maps each listed block's display key to its Carpet data. LB_Blocks holds the same keys in
    ''' the same sorted order, so a list-box index is also an index into Values. Each successful
    ''' refresh replaces the whole list.
    ''' </summary>
    Public tBlockRefList As New SortedList(Of String, AcScriptObjects_CARPET_BlockToLayout.Carpet)
    Public tActiveDoc As Document = Nothing
    Private tLayoutDict As Dictionary(Of String, ObjectId) = Nothing
    ''' <summary>
    ''' Template layouts from the last import, keyed by layout name, in the same order as the
    ''' LB_Layouts items. Every import sets it to Nothing first, so a failed read leaves no stale
    ''' sizes for fitsOnPaper or stale frozen-layer lists for the create handlers.
    ''' </summary>
    Private pLayoutDict As New Dictionary(Of String, AcScriptObjects_CARPET_BlockToLayout.myLayout)
    ''' <summary>
    ''' Layout name to block, read and written by createLayoutOLD, which uses it to find and delete
    ''' a layout made earlier for the same block reference before adding the new one.
    ''' </summary>
    Public tCreatedLayouts As New Dictionary(Of String, AcScriptObjects_CARPET_BlockToLayout.Carpet)
    Private pSourceDWG As String = ""
    ''' <summary>
    ''' Second choice for the attribute tag whose value names a block in the list, used by
    ''' generateCarpetList when TB_DisplayName is blank.
    ''' </summary>
    Private pDisplayName As String = ""
    Private pFileName As String = ""
    Private pOverwrite As Boolean = False
    Private pLayerFilter As String = ""
    ''' <summary>
    ''' The two attribute filters are kept in these fields, not in My.Settings. Form_Closing stores
    ''' them and Form_Load reads them back, so they come back only when the same form instance is
    ''' shown again.
    ''' </summary>
    Private pAttrFilter1 As String = ""
    Private pAttrFilter2 As String = ""

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim tMsgId As Long = MessagesLastID(MsgTypes.All)
        Text = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        Dim tLayoutPath As String = My.Settings.BlockToLayout___LayoutTemplateDWG
        Dim tAttrFilter1 As String = pAttrFilter1
        Dim tAttrFilter2 As String = pAttrFilter2
        Dim tDisplayName As String = My.Settings.BlockToLayout___AttNameForDisplay
        Dim tLayerFilter As String = My.Settings.BlockToLayout___LayerFilter

        ' A saved template path whose file no longer exists is dropped without a message, and the
        ' path box stays empty.
        If Not String.IsNullOrWhiteSpace(tLayoutPath) AndAlso My.Computer.FileSystem.FileExists(tLayoutPath) Then
            ' Setting the text raises TB_LayoutsPath_TextChanged, which runs B_ImportLayouts_Click.
            TB_LayoutsPath.Text = tLayoutPath
        End If
        'Attribute und Attributfilter
        If Not String.IsNullOrWhiteSpace(tAttrFilter1) Then
            TB_Filter1.Text = tAttrFilter1
        End If
        If Not String.IsNullOrWhiteSpace(tAttrFilter2) Then
            TB_Filter2.Text = tAttrFilter2
        End If
        If Not String.IsNullOrWhiteSpace(tDisplayName) Then
            TB_DisplayName.Text = tDisplayName
        End If
        If Not String.IsNullOrWhiteSpace(tLayerFilter) Then
            TB_LayerFilter.Text = tLayerFilter
        End If

        ' Runs after the filter boxes are filled, so the block list uses the restored filters.
        ' The handlers are called directly: PerformClick does nothing while the form is not yet
        ' visible. The import clears the list that the text change filled.
        B_RefreshCurrent_Click(B_RefreshCurrent, EventArgs.Empty)

        ' The path box is still empty here only when no usable saved template was found, so the
        ' layout list is just cleared.
        If Not String.IsNullOrWhiteSpace(TB_LayoutsPath.Text) Then
            B_ImportLayouts_Click(B_ImportLayouts, EventArgs.Empty)
        Else
            LB_Layouts.Items.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Each value is stored only when it is not blank, so clearing a box cannot erase a stored
    ''' value. The template path is stored only when its file exists. My.Settings.Save at the end
    ''' writes everything in one go.
    ''' </summary>
    Private Sub Form_Closing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim tPath As String = TB_LayoutsPath.Text.Trim
        Dim tAttrFilter1 As String = TB_Filter1.Text.Trim
        Dim tAttrFilter2 As String = TB_Filter2.Text.Trim
        Dim tDisplayName As String = TB_DisplayName.Text.Trim
        Dim tLayerFilter As String = TB_LayerFilter.Text.Trim
        If Not String.IsNullOrWhiteSpace(tPath) Then
            If My.Computer.FileSystem.FileExists(tPath) Then
                My.Settings.BlockToLayout___LayoutTemplateDWG = tPath
            End If
        End If

        If Not String.IsNullOrWhiteSpace(tAttrFilter1) Then
            pAttrFilter1 = tAttrFilter1
        End If
        If Not String.IsNullOrWhiteSpace(tAttrFilter2) Then
            pAttrFilter2 = tAttrFilter2
        End If
        If Not String.IsNullOrWhiteSpace(tDisplayName) Then
            My.Settings.BlockToLayout___AttNameForDisplay = tDisplayName
        End If
        If Not String.IsNullOrWhiteSpace(tLayerFilter) Then
            My.Settings.BlockToLayout___LayerFilter = tLayerFilter
        End If

        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Runs both when the user picks a template and when LB_Blocks_SelectedIndexChanged sets
    ''' SelectedItem. It shows the layout's myLayout in PG_Layout. Messages added since tMsgId are
    ''' shown together at the end, the same pattern every handler here uses.
    ''' </summary>
    Private Sub LB_Layouts_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LB_Layouts.SelectedIndexChanged
        Dim tMsgId As Long = MessagesLastID(MsgTypes.All)
        Dim tSel As Object = LB_Layouts.SelectedItem
        Dim tSelStr As String = ""

        If tSel IsNot Nothing Then
            tSelStr = tSel.ToString
            ' formShowLayoutValues returns False when pLayoutDict is Nothing or the name is not in
            ' it. It has already added its own message in both cases, and the generic one below is
            ' added after it.
            Dim tFormShow As Boolean = formShowLayoutValues(tSelStr, pLayoutDict)
            If tFormShow Then
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Unbekannter Fehler", Nothing, MsgTypes.All, False, Nothing)
                Else
                    MessageAdd2("Unknown Error", Nothing, MsgTypes.All, False, Nothing)
                End If
            End If
        End If
        If tMsgId < MessagesLastID(MsgTypes.All) Then
            MessagesShow(tMsgId, MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Also called from TB_LayoutsPath_TextChanged and Form_Load. There are three outcomes. A
    ''' readable .dwg fills the list with layout names in dictionary order. A file that cannot be
    ''' opened gives a "no layouts" message. Any other extension gives a file-type message.
    ''' </summary>
    Private Sub B_ImportLayouts_Click(sender As Object, e As EventArgs) Handles B_ImportLayouts.Click
        Dim tMsgId As Long = MessagesLastID(MsgTypes.All)
        Dim tPath As String = TB_LayoutsPath.Text
        pLayoutDict = Nothing

        If Not String.IsNullOrWhiteSpace(tPath) AndAlso My.Computer.FileSystem.FileExists(tPath) Then
            ' The extension check ignores case: "PLAN.DWG" is read, and "plan.dxf" gets the
            ' file-type message.
            If tPath.ToLower.EndsWith(".dwg") Then
                LB_Layouts.Items.Clear()
                Dim tLayoutDict As Dictionary(Of String, AcScriptObjects_CARPET_BlockToLayout.myLayout) = importLayouts(tPath)
                ' importLayouts returns Nothing only when opening the file threw. An error inside
                ' readLayouts still returns a dictionary, possibly empty. In that case the list
                ' stays empty and this message is not shown.
                If tLayoutDict IsNot Nothing Then
                    pLayoutDict = tLayoutDict
                    For Each tEntry In tLayoutDict
                        LB_Layouts.Items.Add(tEntry.Key)
                    Next
                Else 'empty layoutdict, couldn't import
                    LB_Layouts.Items.Clear()
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Keine Layouts in '" & tPath & "' gefunden", Nothing, MsgTypes.All, False, Nothing)
                    Else
                        MessageAdd2("No layouts found in '" & tPath & "'", Nothing, MsgTypes.All, False, Nothing)
                    End If
                End If
            Else 'wrong fileformat
                LB_Layouts.Items.Clear()
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Falscher Datei-Typ", Nothing, MsgTypes.All, False, Nothing)
                Else
                    MessageAdd2("Wrong file type", Nothing, MsgTypes.All, False, Nothing)
                End If
            End If
        Else 'file path empty, don't do anything. Clear List for better feedback though
            LB_Layouts.Items.Clear()
        End If

        If tMsgId < MessagesLastID(MsgTypes.All) Then
            MessagesShow(tMsgId, MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Shows the block's data and preselects the best template. The handler also runs when
    ''' B_CreateAllLayouts sets SelectedIndex in code, and that is how that loop picks a template
    ''' for each block.
    ''' </summary>
    Private Sub LB_Blocks_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LB_Blocks.SelectedIndexChanged
        Dim tMsgId As Long = MessagesLastID(MsgTypes.All)
        Dim tIndex As Integer = LB_Blocks.SelectedIndex

        ' SelectedIndex is -1 when the selection was cleared, for example by Items.Clear during a
        ' refresh. The upper bound keeps Values(Index) inside tBlockRefList.
        If tIndex >= 0 AndAlso tIndex <= LB_Blocks.Items.Count - 1 Then
            Try
                Dim tCalculatedLayout As String = ""
                Dim tFormShow As Boolean = formShowCarpetValues(tIndex, tBlockRefList)
                If tFormShow Then
                    ' Without imported templates nothing can be matched. The warning box is shown
                    ' and the current layout selection is left as it is.
                    If pLayoutDict IsNot Nothing AndAlso Not pLayoutDict.Count < 1 Then
                        tCalculatedLayout = fitsOnPaper(tIndex, tBlockRefList, pLayoutDict)
                        ' Setting SelectedItem to Nothing makes LB_Layouts.SelectedIndex -1. That
                        ' stops B_CreateLayout, and B_CreateAllLayouts then records the block as
                        ' failed. "NoValues" keeps whatever template was selected before. Any
                        ' other string is a layout name.
                        If tCalculatedLayout = "" Then 'no layout found
                            LB_Layouts.SelectedItem = Nothing
                            TB_NoFittingLayout.Visible = True
                        ElseIf tCalculatedLayout = "NoValues" Then
                            'keep selection
                        Else 'found maching sheets to block
                            LB_Layouts.SelectedItem = tCalculatedLayout
                            TB_NoFittingLayout.Visible = False
                        End If
                    Else 'pLayoutDict = nothing oder 0
                        TB_NoFittingLayout.Visible = True
                    End If
                Else 'show form failed. should not be possible
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Unbekannter Fehler", Nothing, MsgTypes.All, False, Nothing)
                    Else
                        MessageAdd2("Unknown error", Nothing, MsgTypes.All, False, Nothing)
                    End If
                End If
            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler. nochmal versuchen", Nothing, MsgTypes.All, False, Nothing)
                Else
                    MessageAdd2("Error, please retry", Nothing, MsgTypes.All, False, Nothing)
                End If
            End Try
        End If

        If tMsgId < MessagesLastID(MsgTypes.All) Then
            MessagesShow(tMsgId, MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Creates one layout, named after the selected block's key, from the selected template. It
    ''' then freezes in the new viewports the layers that were frozen in the template's chosen
    ''' viewport. One document lock covers both calls.
    ''' </summary>
    Private Sub B_CreateLayout_Click(sender As Object, e As EventArgs) Handles B_CreateLayout.Click
        Dim tMsgId As Long = MessagesLastID(MsgTypes.All)
        If LB_Blocks.SelectedIndex >= 0 AndAlso Not LB_Layouts.SelectedIndex < 0 Then
            TB_NoFittingLayout.Visible = False

            Dim AcadDoc As Document = Application.DocumentManager.MdiActiveDocument
            Dim tDocLock As DocumentLock = Nothing
            Dim tNewLayoutName As String = ""
            Dim tNonCreatedLayouts As New List(Of String)
            ' Indexing Values by the list-box index is valid because LB_Blocks was filled in the
            ' sorted list's key order.
            Dim tCarpetBlock As AcScriptObjects_CARPET_BlockToLayout.Carpet = tBlockRefList.Values(LB_Blocks.SelectedIndex)
            Dim tSourceLayoutName As String = LB_Layouts.SelectedItem.ToString
            ' The new layout takes the block's list key as its name, which is the name
            ' B_JumpToLayout looks up later. For example, key "Room#001" gives layout "Room#001".
            Dim tTargetLayoutName As String = LB_Blocks.SelectedItem.ToString
            Try
                tDocLock = AcadDoc.LockDocument
                If Not String.IsNullOrWhiteSpace(TB_LayoutsPath.Text) AndAlso Not LB_Layouts.SelectedIndex < 0 Then
                    tNewLayoutName = createLayout(AcadDoc, TB_LayoutsPath.Text, tSourceLayoutName, tTargetLayoutName, tCarpetBlock)
                Else
                    'cant create layout without file, or source-layout
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Kein Layout ausgewählt", Nothing, MsgTypes.All, False, Nothing)
                    Else
                        MessageAdd2("No Layout selected", Nothing, MsgTypes.All, False, Nothing)
                    End If
                End If

                ' createLayout returns "" after reporting its own error. This message adds the
                ' block name to it.
                If String.IsNullOrWhiteSpace(tNewLayoutName) Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Fehler beim Erstellen des Layouts '" & tTargetLayoutName & "'", Nothing, MsgTypes.All, False, Nothing)
                    Else
                        MessageAdd2("Error creating layout '" & tTargetLayoutName & "'", Nothing, MsgTypes.All, False, Nothing)
                    End If
                Else 'layout created, freeze layers for new layout
                    ' Frozen is the layer-name list taken from the template's chosen viewport in
                    ' readLayouts. freezeVPLayers skips names that the drawing's layer table does
                    ' not have.
                    freezeVPLayers(tNewLayoutName, pLayoutDict.Item(tSourceLayoutName).Frozen)
                End If
            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler bei Layout Erstellung", Nothing, MsgTypes.All, False, Nothing)
                Else
                    MessageAdd2("Error creating layout", Nothing, MsgTypes.All, False, Nothing)
                End If
            Finally
                ' The lock is released in Finally, so a thrown error never leaves the document
                ' locked.
                If tDocLock IsNot Nothing Then
                    tDocLock.Dispose()
                    tDocLock = Nothing
                End If
            End Try
        Else 'no block or layout selected
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Kein Block oder Vorgabe-Layout ausgewählt, neues Layout konnte nicht erstellt werden", Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("No block or layout template selected, couldn't create new layout", Nothing, MsgTypes.All, False, Nothing)
            End If
        End If

        If tMsgId < MessagesLastID(MsgTypes.All) Then
            MessagesShow(tMsgId, MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Creates a layout for every listed block, each from the template that selecting it
    ''' preselects. Blocks that fail do not stop the loop, and they are reported together at the
    ''' end.
    ''' </summary>
    Private Sub B_CreateAllLayouts_Click(sender As Object, e As EventArgs) Handles B_CreateAllLayouts.Click
        Dim tMsgId As Long = MessagesLastID(MsgTypes.All)
        'erstellt fuer jeden Block ein Layout mit dem jeweils ausgewaehlten Vorlagelayout
        If LB_Blocks.Items.Count > 0 AndAlso LB_Layouts.Items.Count > 0 Then
            Dim tNonCreatedLayouts As New List(Of String)
            Dim bNonLayoutCreated As Boolean = False
            Dim AcadDoc As Document = Application.DocumentManager.MdiActiveDocument
            Dim tDocLock As DocumentLock = Nothing
            For tIndex = 0 To LB_Blocks.Items.Count - 1
                ' Setting SelectedIndex raises LB_Blocks_SelectedIndexChanged at once. That runs
                ' fitsOnPaper and selects the block's template before the lines below read
                ' LB_Layouts. Example: block 0 fits "A3" and block 1 fits nothing. For block 1 the
                ' layout index is -1, so it is listed as failed. A block without a size keeps the
                ' template chosen for the block before it.
                LB_Blocks.SelectedIndex = tIndex
                Dim tActBlockIndex As Integer = LB_Blocks.SelectedIndex
                Dim tActCBlock As AcScriptObjects_CARPET_BlockToLayout.Carpet = tBlockRefList.Values(tActBlockIndex)
                Dim tSourceLayoutName As String = ""
                Dim tNewLayoutName As String = ""
                Dim tTargetLayoutName As String = LB_Blocks.SelectedItem.ToString
                ' Each block gets a fresh lock, which is released at the end of its iteration.
                ' createLayout and freezeVPLayers catch their own errors.
                tDocLock = AcadDoc.LockDocument
                If Not String.IsNullOrWhiteSpace(TB_LayoutsPath.Text) AndAlso Not LB_Layouts.SelectedIndex < 0 Then
                    tSourceLayoutName = LB_Layouts.SelectedItem.ToString
                    tNewLayoutName = createLayout(AcadDoc, TB_LayoutsPath.Text, tSourceLayoutName, tTargetLayoutName, tActCBlock)
                Else
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Kein passendeds Vorlagelayout gefunden", Nothing, MsgTypes.All, False, Nothing)
                    Else
                        MessageAdd2("No suitable layout template found", Nothing, MsgTypes.All, False, Nothing)
                    End If
                End If

                ' Any block that got no layout, whether from no template or from a failed
                ' creation, is added to one list. That list is reported once after the loop.
                If String.IsNullOrWhiteSpace(tNewLayoutName) Then
                    tNonCreatedLayouts.Add(LB_Blocks.SelectedItem.ToString)
                    bNonLayoutCreated = True
                Else 'layout created, freeze layers for new layout
                    ' tSourceLayoutName is set only in the branch that calls createLayout, so a
                    ' non-empty result always has a matching key in pLayoutDict.
                    freezeVPLayers(tNewLayoutName, pLayoutDict.Item(tSourceLayoutName).Frozen)
                End If
                If tDocLock IsNot Nothing Then
                    tDocLock.Dispose()
                    tDocLock = Nothing
                End If

            Next
            If bNonLayoutCreated Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler beim Erstellen der Layouts für folgende Blöcke: " & String.Join(", ", tNonCreatedLayouts), Nothing, MsgTypes.All, False, Nothing)
                Else
                    MessageAdd2("Error creating layouts for the following blocks: " & String.Join(", ", tNonCreatedLayouts), Nothing, MsgTypes.All, False, Nothing)
                End If
            End If
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Keine Blöcke oder Layouts gefunden", Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("No blocks or layouts found", Nothing, MsgTypes.All, False, Nothing)
            End If
        End If

        If tMsgId < MessagesLastID(MsgTypes.All) Then
            MessagesShow(tMsgId, MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the block list from the active drawing, using the layer filter and up to two
    ''' attribute-tag filters from the text boxes.
    ''' </summary>
    Private Sub B_RefreshCurrent_Click(sender As Object, e As EventArgs) Handles B_RefreshCurrent.Click
        'updates currentdrawing name and list of blocks matching criteria
        Dim tNewCarpetBlockList As SortedList(Of String, AcScriptObjects_CARPET_BlockToLayout.Carpet) = Nothing
        Dim tFilterList As New List(Of String)
        Dim tLayerFilter As String = TB_LayerFilter.Text

        ' Both lists' selections and the block property grid are cleared before the rebuild, so
        ' nothing from the previous list stays selected or displayed.
        LB_Blocks.Items.Clear()
        LB_Layouts.SelectedItems.Clear() 'reset selection

        PG_Carpet.SelectedObject = Nothing
        'if filter
        If Not String.IsNullOrWhiteSpace(TB_Filter1.Text) Then
            tFilterList.Add(TB_Filter1.Text)
        End If
        If Not String.IsNullOrWhiteSpace(TB_Filter2.Text) Then
            tFilterList.Add(TB_Filter2.Text)
        End If
        ' Returns Nothing when the selection finds nothing or an error occurs. tBlockRefList is
        ' then not replaced.
        tNewCarpetBlockList = formUpdateCurrentDrawing(tFilterList, tLayerFilter)
        If tNewCarpetBlockList IsNot Nothing Then
            tBlockRefList = tNewCarpetBlockList
            ' The keys are added in the sorted list's own order, which keeps LB_Blocks item i
            ' matched to tBlockRefList.Values(i).
            For Each tEntry In tNewCarpetBlockList
                LB_Blocks.Items.Add(tEntry.Key)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Shows or hides both property grids and resizes the form to fit. The indeterminate state
    ''' behaves like unchecked.
    ''' </summary>
    Private Sub CB_Details_CheckedChanged(sender As Object, e As EventArgs) Handles CB_Details.CheckedChanged
        'handle form width
        If CB_Details.CheckState = CheckState.Checked Then
            PG_Carpet.Visible = True
            PG_Layout.Visible = True
        ElseIf CB_Details.CheckState = CheckState.Unchecked Then
            PG_Carpet.Visible = False
            PG_Layout.Visible = False
        ElseIf CB_Details.CheckState = CheckState.Indeterminate Then
            PG_Carpet.Visible = False
            PG_Layout.Visible = False
        End If
        If PG_Layout.Visible Then
            ' The width reaches the right edge of PG_Layout plus a margin when the details are
            ' shown. Otherwise it reaches the right edge of the import button.
            Width = (PG_Layout.Location.X + PG_Layout.Width + 22)
        Else
            Width = (B_ImportLayouts.Location.X + B_ImportLayouts.Width + 18)
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick one template file and loads its layouts into LB_Layouts.
    ''' </summary>
    Private Sub B_FileBrowser_Click(sender As Object, e As EventArgs) Handles B_FileBrowser.Click
        'only allow one file at the time!
        Dim tPath As String = "c:\"
        Dim tMsgId As Long = MessagesLastID(MsgTypes.All)

        ' The dialog opens in the current template's folder when that file exists, and in C:\
        ' otherwise.
        If Not String.IsNullOrWhiteSpace(TB_LayoutsPath.Text) Then
            If My.Computer.FileSystem.FileExists(TB_LayoutsPath.Text) Then
                tPath = IO.Path.GetDirectoryName(TB_LayoutsPath.Text)
            End If
        End If

        Dim tOFD As New OpenFileDialog With {
            .Filter = "DWG Dateien (*.dwg)|*.dwg|Alle Dateien (*.*)|*.*",
            .FilterIndex = 1,
            .InitialDirectory = tPath,
            .Multiselect = False
            }
        Dim tDlgRes As DialogResult = tOFD.ShowDialog
        If tDlgRes = Windows.Forms.DialogResult.OK Then
            ' Assigning Text raises TB_LayoutsPath_TextChanged, which already runs an import. The
            ' block below then reads the file once more and fills the list again.
            TB_LayoutsPath.Text = tOFD.FileName
            'Load in List if filetype is valid (only 1 file can be selected so we skip check)
            Dim tPathCheck As String = TB_LayoutsPath.Text

            pLayoutDict = Nothing

            If tPathCheck.ToLower.EndsWith(".dwg") Then
                LB_Layouts.Items.Clear()
                Dim tLayoutDict As Dictionary(Of String, AcScriptObjects_CARPET_BlockToLayout.myLayout) = importLayouts(tPathCheck)
                If tLayoutDict IsNot Nothing Then
                    pLayoutDict = tLayoutDict
                    For Each tEntry In tLayoutDict
                        LB_Layouts.Items.Add(tEntry.Key)
                    Next
                Else 'empty layoutdict, couldn't import
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Keine Layouts in '" & tPathCheck & "' gefunden", Nothing, MsgTypes.All, False, Nothing)
                    Else
                        MessageAdd2("No Layouts found in '" & tPathCheck & "'", Nothing, MsgTypes.All, False, Nothing)
                    End If
                End If
            Else 'wrong fileformat
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Falscher Datei-Typ", Nothing, MsgTypes.All, False, Nothing)
                Else
                    MessageAdd2("Wrong file type", Nothing, MsgTypes.All, False, Nothing)
                End If
            End If
        End If
        If tMsgId < MessagesLastID(MsgTypes.All) Then
            MessagesShow(tMsgId, MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Zooms model space to the selected block. The Carpet is found by the selected key, which
    ''' gives the same entry as the index lookup used elsewhere.
    ''' </summary>
    Private Sub B_Zoom_Click(sender As Object, e As EventArgs) Handles B_Zoom.Click
        Dim tMsgId As Long = MessagesLastID(MsgTypes.All)

        If Not LB_Blocks.SelectedIndex < 0 Then
            Dim tSelCarpet As AcScriptObjects_CARPET_BlockToLayout.Carpet = tBlockRefList.Item(LB_Blocks.SelectedItem.ToString)
            ' zoomToObject returns False after reporting the exception itself, and this message is
            ' added to it.
            If zoomToObject(tSelCarpet) Then
            Else 'something went wrong
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler beim Zoomen", Nothing, MsgTypes.All, False, Nothing)
                Else
                    MessageAdd2("Error while zooming", Nothing, MsgTypes.All, False, Nothing)
                End If
            End If
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Kein Block ausgewählt", Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("No block selected", Nothing, MsgTypes.All, False, Nothing)
            End If
        End If

        If tMsgId < MessagesLastID(MsgTypes.All) Then
            MessagesShow(tMsgId, MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Switches to the layout made for the selected block. Layouts are named after the block keys,
    ''' so the key is passed on as is. redirectLayout reports a missing layout itself.
    ''' </summary>
    Private Sub B_JumpToLayout_Click(sender As Object, e As EventArgs) Handles B_JumpToLayout.Click
        Dim tMsgId As Long = MessagesLastID(MsgTypes.All)

        If Not LB_Blocks.SelectedIndex < 0 Then
            Dim tTargetBlRef As AcScriptObjects_CARPET_BlockToLayout.Carpet = tBlockRefList.Item(LB_Blocks.SelectedItem.ToString)
            If redirectLayout(LB_Blocks.SelectedItem.ToString) Then
            Else 'something went wrong
                'handled in function
            End If
        End If

        If tMsgId < MessagesLastID(MsgTypes.All) Then
            MessagesShow(tMsgId, MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub

#Region "IMPORT LAYOUTS"

    ''' <summary>
    ''' Opens the file as a side database with returnDWGDB and reads it with readLayouts. The side
    ''' database is closed and disposed in Finally. Errors while opening are caught here and give
    ''' Nothing.
    ''' </summary>
    Private Function importLayouts(ByVal tPath As String) As Dictionary(Of String, AcScriptObjects_CARPET_BlockToLayout.myLayout)
        Dim importDB As Database = Nothing
        Dim tLayoutDict As Dictionary(Of String, AcScriptObjects_CARPET_BlockToLayout.myLayout) = Nothing

        ' An empty or Nothing path returns Nothing without touching the file system.
        If tPath IsNot Nothing AndAlso tPath.Length > 0 Then
            Try
                importDB = returnDWGDB(tPath)
                tLayoutDict = readLayouts(importDB)
            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler beim Importieren der Layouts: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
                Else
                    MessageAdd2("Error while importing layouts: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
                End If
                tLayoutDict = Nothing
            Finally
                If importDB IsNot Nothing Then
                    importDB.CloseInput(True)
                    importDB.Dispose()
                    importDB = Nothing
                End If
            End Try
        Else 'die funktion wird nur aufgerufen, wenn auch eine file existiert
            tLayoutDict = Nothing
        End If

        Return tLayoutDict
    End Function
    ''' <summary>
    ''' Database(False, True) creates an empty database with no default objects and no document.
    ''' ReadDwgFile loads the drawing, and CloseInput(True) reads it fully into memory and releases
    ''' the file. On error the half-built database is disposed before the exception is rethrown, so
    ''' callers get either an open database or an exception.
    ''' </summary>
    Private Function returnDWGDB(ByVal Path As String) As Database
        Dim importDB As New Database(False, True)
        Try
            importDB.ReadDwgFile(Path, IO.FileShare.Read, False, "")
            importDB.CloseInput(True)
        Catch
            importDB.Dispose()
            Throw
        End Try

        Return importDB
    End Function
    ''' <summary>
    ''' Builds one myLayout for each layout except Model. The transaction is only read from and is
    ''' disposed without a commit. An exception stops the reading, and the layouts added up to that
    ''' point are still returned.
    ''' </summary>
    Private Function readLayouts(ByVal DB As Database) As Dictionary(Of String, AcScriptObjects_CARPET_BlockToLayout.myLayout)
        Dim tDBTrans As Transaction = Nothing
        Dim tLayoutDict As DBDictionary
        Dim tLayoutId As ObjectId
        Dim tLayout As Layout
        Dim tLayoutList As New Dictionary(Of String, AcScriptObjects_CARPET_BlockToLayout.myLayout)
        Try
            tDBTrans = DB.TransactionManager.StartTransaction
            tLayoutDict = TryCast(tDBTrans.GetObject(DB.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
            'da layout dictionary
            For Each tDictEntry As DBDictionaryEntry In tLayoutDict
                tLayoutId = tDictEntry.Value
                tLayout = TryCast(tDBTrans.GetObject(tLayoutId, OpenMode.ForRead), Layout)
                Dim tLayoutName As String = tLayout.LayoutName
                ' The comparison is case-sensitive, so only a layout named exactly "Model" is left
                ' out.
                If Not tLayoutName = "Model" Then
                    Dim tMyLayoutClass As AcScriptObjects_CARPET_BlockToLayout.myLayout = Nothing
                    Dim tLayoutValid As Boolean = True
                    Dim tFrozenLayers As List(Of String)
                    Dim tSelVPArea As Double = 0
                    Dim tSelVPwidth As Double = 0
                    Dim tSelVPheight As Double = 0
                    Dim tSelVPScale As Double = 0
                    Dim tSelVPID As ObjectId = ObjectId.Null
                    ' The paper size and area are in the layout's PlotPaperUnits. The unit text is
                    ' for display only, and unknown unit types leave it empty.
                    Dim tPaperWidth As Double = tLayout.PlotPaperSize.X
                    Dim tPaperHeight As Double = tLayout.PlotPaperSize.Y
                    Dim tPaperArea As Double = tPaperHeight * tPaperWidth
                    Dim tPaperUnit As String = ""
                    If tLayout.PlotPaperUnits = PlotPaperUnit.Inches Then
                        tPaperUnit = "inch"
                    ElseIf tLayout.PlotPaperUnits = PlotPaperUnit.Millimeters Then
                        tPaperUnit = "mm"
                    ElseIf tLayout.PlotPaperUnits = PlotPaperUnit.Pixels Then
                        tPaperUnit = "px"
                    End If
                    ' The print scale is stored as a ratio. For example, a custom scale of 1:100
                    ' gives 0.01 and 1:1 gives 1.
                    Dim tplotprintscale As Double = tLayout.CustomPrintScale.Numerator / tLayout.CustomPrintScale.Denominator
                    'Get Viewports on current layout
                    Dim tVPList As New ObjectIdCollection
                    Dim tCount As Integer = 0
                    ' The first VIEWPORT met in the layout's block is counted and passed over.
                    ' Only the ones after it become candidates in tVPList.
                    For Each tEnt As ObjectId In CType(tDBTrans.GetObject(tLayout.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                        If tEnt.ObjectClass.DxfName.ToUpper = "VIEWPORT" Then
                            If tCount = 0 Then
                                tCount += 1
                            Else 'first is always model!?
                                tVPList.Add(tEnt)
                                tCount += 1
                            End If
                        End If
                    Next
                    ' The largest viewport wins. A later one replaces it only if its area is at
                    ' least as large and it fits the paper; smaller ones and those outside the
                    ' paper are passed over, and validity is judged on the chosen one below.
                    For Each tVP As ObjectId In tVPList
                        Dim tCurVP As Viewport = CType(tDBTrans.GetObject(tVP, OpenMode.ForRead), Viewport)
                        Dim tCurVPArea As Double = tCurVP.Width * tCurVP.Height
                        ' The first candidate is taken without the paper check. The test after the
                        ' loop then marks the layout invalid unless a later viewport of at least
                        ' equal area fits. On 297 x 210 paper, viewports 100 x 50 (5000) then 120
                        ' x 60 (7200) select the second. In the reverse order, the first is kept.
                        If tSelVPArea = 0 Then
                            tSelVPArea = tCurVPArea
                            tSelVPwidth = tCurVP.Width
                            tSelVPheight = tCurVP.Height
                            tSelVPScale = tCurVP.CustomScale
                            tSelVPID = tVP
                        Else
                            If tCurVPArea >= tSelVPArea AndAlso tCurVP.Height <= tPaperHeight AndAlso tCurVP.Width <= tPaperWidth Then
                                'should spare VP outside page border
                                tSelVPArea = tCurVPArea
                                tSelVPScale = tCurVP.CustomScale
                                tSelVPwidth = tCurVP.Width
                                tSelVPheight = tCurVP.Height
                                tSelVPID = tVP
                                tLayoutValid = True
                            End If
                        End If
                    Next
                    ' Example: on a 297 x 210 sheet, a viewport 300 wide marks the layout invalid,
                    ' and fitsOnPaper never picks invalid layouts. So does a layout without a
                    ' viewport of its own, which has no frozen layers either.
                    If tSelVPID.IsNull OrElse tSelVPArea > tPaperArea OrElse tSelVPheight > tPaperHeight OrElse tSelVPwidth > tPaperWidth Then
                        tLayoutValid = False
                    End If

                    'get all frozen layers from active viewport in selected layout
                    tFrozenLayers = If(tSelVPID.IsNull, New List(Of String), getFrozenLayers(tDBTrans, tSelVPID))
                    tMyLayoutClass = New AcScriptObjects_CARPET_BlockToLayout.myLayout(tLayoutName, tSelVPheight, tSelVPwidth, tPaperHeight, tPaperWidth, tSelVPScale, tLayoutValid, tplotprintscale, tPaperUnit, tFrozenLayers)
                    ' Keyed by layout name, the same string LB_Layouts shows and createLayout
                    ' later passes to GetLayoutId in the template.
                    tLayoutList.Add(tLayoutName, tMyLayoutClass)
                End If
            Next
        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Read Layouts error: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("Read Layouts error: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            End If
        Finally
            If tDBTrans IsNot Nothing Then
                tDBTrans.Dispose()
                tDBTrans = Nothing
            End If
        End Try
        Return tLayoutList
    End Function
    ''' <summary>
    ''' Puts the named template's myLayout into PG_Layout. A name missing from LayoutDict makes Item
    ''' throw. That is caught here, reported, and returned as False.
    ''' </summary>
    Private Function formShowLayoutValues(ByVal LayoutName As String, ByVal LayoutDict As Dictionary(Of String, AcScriptObjects_CARPET_BlockToLayout.myLayout)) As Boolean
        Dim tSuccess As Boolean = True
        Try
            If LayoutDict Is Nothing Then 'if no layout list exists
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Keine layout liste", Nothing, MsgTypes.All, False, Nothing)
                Else
                    MessageAdd2("No layouts listed", Nothing, MsgTypes.All, False, Nothing)
                End If
                tSuccess = False
            Else 'update current Layoutvalues
                Dim tCurMyLayout As AcScriptObjects_CARPET_BlockToLayout.myLayout = LayoutDict.Item(LayoutName)
                PG_Layout.SelectedObject = tCurMyLayout
            End If
        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("Error: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            End If
            tSuccess = False
        End Try
        Return tSuccess
    End Function
    ''' <summary>
    ''' Takes the layer names frozen in one viewport. Each layer record is opened through the given
    ''' transaction, which must belong to the viewport's database. Names that are empty after
    ''' trimming are left out.
    ''' </summary>
    Private Function getFrozenLayers(ByRef TrAct As Transaction, ByVal VPID As ObjectId) As List(Of String)
        'gibt namen aller eingefrorenen Layer auf aktuellem viewport des entspr. layouts zurück
        Dim tFrozenLayerNameList As New List(Of String)
        Dim tVP As Viewport = CType(TrAct.GetObject(VPID, OpenMode.ForRead), Viewport)
        Dim tFrozenLayerIDs As ObjectIdCollection = tVP.GetFrozenLayers
        For Each tLID As ObjectId In tFrozenLayerIDs
            Dim tCurLayer As LayerTableRecord = CType(TrAct.GetObject(tLID, OpenMode.ForRead), LayerTableRecord)
            If tCurLayer.Name.Trim.Length > 0 Then
                tFrozenLayerNameList.Add(tCurLayer.Name)
            End If
        Next
        Return tFrozenLayerNameList
    End Function

#End Region

#Region "CARPETBLOCKS"

    ''' <summary>
    ''' The grid is cleared first, so after an error it shows nothing rather than the previous
    ''' block. An index outside the list makes Values throw, which is caught and returned as False.
    ''' </summary>
    Private Function formShowCarpetValues(ByVal Index As Integer, ByVal List As SortedList(Of String, AcScriptObjects_CARPET_BlockToLayout.Carpet)) As Boolean
        Dim tSuccess As Boolean = True
        PG_Carpet.SelectedObject = Nothing
        Try
            If List Is Nothing Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("'CarpetList' existiert nicht", Nothing, MsgTypes.All, False, Nothing)
                Else
                    MessageAdd2("'CarpetList' does not exist", Nothing, MsgTypes.All, False, Nothing)
                End If
                tSuccess = False
            Else
                Dim tCurCBlock As AcScriptObjects_CARPET_BlockToLayout.Carpet = List.Values(Index)
                PG_Carpet.SelectedObject = tCurCBlock
            End If
        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Unbekannter Fehler: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("Unknown error: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            End If
            tSuccess = False
        End Try
        Return tSuccess
    End Function
    ''' <summary>
    ''' Returns the Layout with the smallest possible VP. The VP is calculated by surface area. Only the free space inside the viewport is calculated, not the real size of the block.
    ''' </summary>
    ''' <param name="BlockIndex">ListBox index of the block to match  from list</param>
    ''' <param name="CarpetList">List of Blocks </param>
    ''' <param name="LayoutDict">List of possible layouts</param>
    ''' <returns>Returns string of the name of the smallest possible layout */ "NoValues" if carpetlist is missing width and length */ "" if nothing found or error </returns>
    Private Function fitsOnPaper(ByVal BlockIndex As Integer, ByVal CarpetList As SortedList(Of String, AcScriptObjects_CARPET_BlockToLayout.Carpet), ByVal LayoutDict As Dictionary(Of String, AcScriptObjects_CARPET_BlockToLayout.myLayout)) As String
        Dim tMatchedLayout As String = ""
        Dim tSelBlRef As AcScriptObjects_CARPET_BlockToLayout.Carpet = CarpetList.Values(BlockIndex)
        Dim tSelBlRefArea As Double

        ' Both sizes must be positive. A block whose exploded geometry has no curves measures 0 x
        ' 0 and gets "NoValues", so the current template selection is kept.
        If tSelBlRef.Length > 0 AndAlso tSelBlRef.Width > 0 Then
            tSelBlRefArea = tSelBlRef.Width * tSelBlRef.Length
        Else
            tMatchedLayout = "NoValues"
            Return tMatchedLayout
        End If

        Dim tVPLeftoverAreaFitmatch As Double = Double.MaxValue 'die Groesse der ungenutzten Flaeche im Viewport. also die Flaeche die zusaetzlich zum block noch über bleibt. je kleiner, desto besser

        Try
            ' Example: a block 2000 wide and 3000 long with VPScale 0.1 becomes 200 x 300, area
            ' 60000. A layout with Height 400 and Width 300 has area 120000 and passes the side
            ' test, leaving 60000. Another with 310 x 200 (62000) fails the side test and is not
            ' chosen.
            For Each tLayout As AcScriptObjects_CARPET_BlockToLayout.myLayout In LayoutDict.Values
                Dim tLayoutArea As Double = tLayout.Height * tLayout.Width
                ' The block size is scaled by the layout's VPScale, so it is compared in the same
                ' units as the layout's Height and Width.
                Dim tBlockWidth As Double = tSelBlRef.Width * tLayout.VPScale
                Dim tBlockHeight As Double = tSelBlRef.Length * tLayout.VPScale
                Dim tBlockArea As Double = tBlockHeight * tBlockWidth

                If tBlockArea > tLayoutArea Then
                    'Layout is to small
                ElseIf tLayout.Valid Then
                    If tBlockArea <= tLayoutArea Then
                        ' The block's scaled Length is compared with the layout Width, and its
                        ' scaled Width with the Height. No turned fit is tried.
                        If tBlockHeight <= tLayout.Width AndAlso tBlockWidth <= tLayout.Height Then
                            ' tVPLeftoverAreaFitmatch starts at Double.MaxValue, so the first
                            ' fitting layout goes through the Else branch, where any leftover is
                            ' smaller. A tie keeps the earlier layout because the test is strict.
                            If tVPLeftoverAreaFitmatch = 0 Then
                                tVPLeftoverAreaFitmatch = tLayoutArea - tBlockArea
                                tMatchedLayout = tLayout.Name
                            Else
                                If tLayoutArea - tBlockArea < tVPLeftoverAreaFitmatch Then
                                    tVPLeftoverAreaFitmatch = tLayoutArea - tBlockArea
                                    tMatchedLayout = tLayout.Name
                                ElseIf tLayoutArea - tBlockArea >= tVPLeftoverAreaFitmatch Then
                                End If

                            End If
                        End If
                    End If
                End If
                ' A leftover of exactly 0 cannot be beaten, so the loop stops at the first exact
                ' fit.
                If tVPLeftoverAreaFitmatch = 0 Then
                    Exit For 'no need to evaluate when you found a perfect one
                End If
            Next

        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler beim evaluieren der Layouts: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("Error during layout evaluation: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            End If
            ' Any error while comparing gives "", which the selection handler treats the same as
            ' no fitting layout.
            tMatchedLayout = ""
        End Try

        Return tMatchedLayout
    End Function
    ''' <summary>
    ''' Creates a new Layout. Existing layout names get renamed. Handles in UI thread to provide SetSystemVariable
    ''' </summary>
    ''' <param name="AcadDoc">active doc from User.</param>
    ''' <param name="SourceFile">Dwg file w/t source layout.</param>
    ''' <param name="SourceLayoutName">Source layout by name to be cloned.</param>
    ''' <param name="TargetLayoutName">New layout by name.</param>
    ''' <param name="Block">Carpet Block to be entered into layout.</param>
    ''' <returns>returns name of the layout and string.empty if failed.</returns>
    Private Function createLayout(ByRef AcadDoc As Document, ByVal SourceFile As String, ByVal SourceLayoutName As String, ByVal TargetLayoutName As String, ByVal Block As AcScriptObjects_CARPET_BlockToLayout.Carpet) As String
        'for cloning, attaching external database see here: https://forums.autodesk.com/t5/net/clone-layout/td-p/4953083
        Dim tCreatedLayout As String = ""
        Dim tAcTr, tSubTr As Transaction
        Dim tDBSub As Database = Nothing
        Dim tEdit As Editor = AcadDoc.Editor
        Dim tVPVariableCurVal As Integer = -1
        Dim tVPvariablename As String = "CREATEVIEWPORTS"

        Try
            ' CREATEVIEWPORTS is set to 0 while the layout is built and is restored in Finally
            ' only when it was read and then changed. A value below 0 means it was never read, and
            ' nothing is restored.
            tVPVariableCurVal = CInt(Application.GetSystemVariable(tVPvariablename))
            If tVPVariableCurVal >= 0 Then
                If CInt(Application.GetSystemVariable(tVPvariablename)) <> 0 Then
                    Application.SetSystemVariable(tVPvariablename, 0)
                End If
            End If

            'Create New Layout CurrentDB
            Dim tCurDB As Database = AcadDoc.Database
            tDBSub = New Database(False, True)
            ' The template is opened as a second side database, separate from the one
            ' importLayouts used, with read-write sharing.
            tDBSub.ReadDwgFile(SourceFile, IO.FileShare.ReadWrite, True, "") 'must state file sharing! otherwise works once per session?!?!
            tDBSub.CloseInput(True)
            tSubTr = tDBSub.TransactionManager.StartTransaction
            'must set WorkingDatabase to SubDatabase!
            HostApplicationServices.WorkingDatabase = tDBSub
            Dim tSubLayoutMgr As LayoutManager = LayoutManager.Current
            ' LayoutManager.Current resolves names in the working database, so the template must
            ' be the working database here. The drawing is made working again before its own
            ' layouts are touched.
            Dim tSourceLayoutID As ObjectId = tSubLayoutMgr.GetLayoutId(SourceLayoutName)
            Dim tSourceLayout As Layout = CType(tSubTr.GetObject(tSourceLayoutID, OpenMode.ForRead), Layout)
            'change current WorkingDB before creating Transaction
            HostApplicationServices.WorkingDatabase = tCurDB
            tAcTr = tCurDB.TransactionManager.StartTransaction
            Dim tCurLayoutDict As DBDictionary = CType(tAcTr.GetObject(tCurDB.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
            Dim tCurLayoutMgr As LayoutManager = LayoutManager.Current
            Dim tCurLayoutID As ObjectId = ObjectId.Null

            ' An existing layout with the target name is deleted, and the deletion is committed
            ' before a new transaction starts, so the name is free for CreateLayout. Running the
            ' tool twice for one block therefore replaces its layout instead of adding a second
            ' one.
            If tCurLayoutDict.Contains(TargetLayoutName) Then
                Dim tExistingLayoutID As ObjectId = tCurLayoutMgr.GetLayoutId(TargetLayoutName)
                If tExistingLayoutID.IsValid AndAlso Not tExistingLayoutID.IsErased Then
                    tCurLayoutMgr.DeleteLayout(TargetLayoutName)
                End If
            End If

            tAcTr.Commit()
            tAcTr.Dispose()
            tAcTr = Nothing
            tAcTr = tCurDB.TransactionManager.StartTransaction

            ' The Carpet's handle is turned back into an object id in the active drawing, so the
            ' block must still exist there. Otherwise GetObject throws and the whole creation is
            ' reported as failed.
            Dim tBlRef As BlockReference = CType(tAcTr.GetObject(tCurDB.GetObjectId(False, Block.Handle, 0), OpenMode.ForRead), BlockReference)
            Dim tAngle As Double = tBlRef.Rotation
            'always with bounding box
            Dim tBBox As Extents3d = getExtents(tBlRef)
            Dim tEMax As Point3d = tBBox.MaxPoint
            Dim tEMin As Point3d = tBBox.MinPoint
            Dim tCenter As Point2d = New Point2d((tEMin.X + tEMax.X) / 2, (tEMin.Y + tEMax.Y) / 2)
            Dim tAngleToSet As Double = 0
            'reading dynamic angle of block
            If tBlRef.IsDynamicBlock Then
                Dim vDynPropBlockRefs As DynamicBlockReferencePropertyCollection = tBlRef.DynamicBlockReferencePropertyCollection
                For Each Prop As DynamicBlockReferenceProperty In vDynPropBlockRefs
                    If Prop.UnitsType = DynamicBlockReferencePropertyUnitsType.Angular Then
                        tAngleToSet = -Val(Prop.Value)
                        Exit For
                    End If
                Next
            End If

            'get target layout
            tCurLayoutID = tCurLayoutMgr.GetLayoutId(TargetLayoutName)
            If Not tCurLayoutID.IsValid Then
                tCurLayoutID = tCurLayoutMgr.CreateLayout(TargetLayoutName)
            End If
            tCurLayoutMgr.CurrentLayout = TargetLayoutName
            Dim tTargetLayout As Layout = CType(tAcTr.GetObject(tCurLayoutID, OpenMode.ForWrite), Layout)

            'copy from source
            tTargetLayout.CopyFrom(tSourceLayout)
            'collect VPs of the source layout
            Dim tMasterVP As Viewport = Nothing
            Dim tMasterVPIdCol As New ObjectIdCollection
            Dim tSkipFirst As Boolean = False
            ' As in readLayouts, the first viewport of the template layout is passed over, and the
            ' later ones are collected for cloning.
            For Each tEntity As ObjectId In CType(tSubTr.GetObject(tSourceLayout.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                If tEntity.ObjectClass.DxfName = "VIEWPORT" Then
                    If tSkipFirst Then
                        tMasterVP = CType(tSubTr.GetObject(tEntity, OpenMode.ForRead).Clone, Viewport)
                        tMasterVPIdCol.Add(tEntity)
                    Else
                        tSkipFirst = True
                    End If
                End If
            Next

            'copy vps from source to current!
            Dim IdMapping As New IdMapping
            ' The viewports are cloned from the template into the new layout's block. With
            ' DuplicateRecordCloning.Ignore, records such as layers that already exist in the
            ' drawing are kept as they are.
            tDBSub.WblockCloneObjects(tMasterVPIdCol, tTargetLayout.BlockTableRecordId, IdMapping, DuplicateRecordCloning.Ignore, False)
            'only vp on target layout/target blockreference
            Dim tNewVPCol As BlockTableRecord = CType(tAcTr.GetObject(tTargetLayout.BlockTableRecordId, OpenMode.ForWrite), BlockTableRecord)
            Dim tNewMasterVPs As New List(Of ObjectId)
            ' tSkip passes over the first entity of the new layout block, whatever its type. Every
            ' later viewport, including the clones, is then aimed at the block.
            Dim tSkip As Boolean = True
            For Each tVport As ObjectId In CType(tAcTr.GetObject(tTargetLayout.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                If tSkip Then ' skip first entry
                    tSkip = False
                Else
                    If tVport.ObjectClass.DxfName.ToUpper = "VIEWPORT" Then
                        tNewMasterVPs.Add(tVport)
                    End If
                End If
            Next


            Dim tVPList As New ObjectIdCollection

            For Each tNVPs As ObjectId In tNewMasterVPs
                tVPList.Add(tNVPs)

                Dim tEditVP As Viewport = CType(tAcTr.GetObject(tNVPs, OpenMode.ForWrite), Viewport)
                tEditVP.Locked = False
                ' With ViewCenter at the origin, ViewTarget alone decides which model point sits
                ' at the viewport's centre.
                tEditVP.ViewCenter = Point2d.Origin 'operating around 0,0
                'handling angle of block
                Dim tDrehungTgt As Double = tAngleToSet - tAngle
                tEditVP.TwistAngle = tDrehungTgt
                'calculating center of vp
                Dim tVPWidth As Double = tEditVP.Width
                Dim tVPHeight As Double = tEditVP.Height
                ' Dividing by CustomScale gives the model-space extent the viewport shows. For
                ' example, 300 x 200 at scale 0.1 shows 3000 x 2000.
                Dim tVPWidthPS As Double = tVPWidth / tEditVP.CustomScale
                Dim tVPHeightPS As Double = tVPHeight / tEditVP.CustomScale
                ' Length is the block's X extent and Width its Y extent, as measured in
                ' generateCarpetList. So X is matched against the viewport width and Y against the
                ' height.
                Dim tCBlWidth As Double = Block.Length 'switch
                Dim tCBlLength As Double = Block.Width
                Dim tDiffWPS As Double = (tVPWidthPS - tCBlWidth) / 2
                Dim tDiffLPS As Double = (tVPHeightPS - tCBlLength) / 2
                ' The spare space is halved and the vector is turned into model orientation.
                ' Example: a view of 3000 x 2000 and a block of 2500 x 1500 give (-250, -250).
                ' With twist 0 it is turned by pi to (250, 250), so the target is the centre plus
                ' (250, 250).
                Dim tVec2d As Vector2d = New Vector2d(-tDiffWPS, -tDiffLPS)
                Dim tVec2dRot As Vector2d = tVec2d.RotateBy(Math.PI - tEditVP.TwistAngle)
                'finaler shift auf 3dpoint mit addition des 2dsvektors
                tEditVP.ViewTarget = New Point3d(tCenter.X + tVec2dRot.X, tCenter.Y + tVec2dRot.Y, 0)
                tEditVP.Locked = True
            Next

            ' The layout name is set again only when it differs from the intended key.
            If tTargetLayout.LayoutName <> TargetLayoutName Then
                tTargetLayout.LayoutName = TargetLayoutName
            End If

            tCreatedLayout = TargetLayoutName
            ' The regen and the commit run last, so tCreatedLayout is already set. If the commit
            ' throws, Catch reports the error but the name is still returned.
            tEdit.Regen()

            tAcTr.Commit()

        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler beim erstellen von Layout " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("Error creating layout: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            End If
        Finally
            ' A failure while the template was the working database leaves it set; the drawing
            ' takes its place again before the template is disposed.
            If HostApplicationServices.WorkingDatabase Is tDBSub Then HostApplicationServices.WorkingDatabase = AcadDoc.Database
            ' Restores CREATEVIEWPORTS only when it was read at the start and has changed since.
            If tVPVariableCurVal >= 0 Then
                If Not tVPVariableCurVal = CInt(Application.GetSystemVariable(tVPvariablename)) Then
                    Application.SetSystemVariable(tVPvariablename, tVPVariableCurVal)
                End If
            End If
            If tAcTr IsNot Nothing Then
                tAcTr.Dispose() : tAcTr = Nothing
            End If
            If tSubTr IsNot Nothing Then
                tSubTr.Dispose() : tSubTr = Nothing
            End If
            If tDBSub IsNot Nothing Then
                tDBSub.Dispose() : tDBSub = Nothing
            End If
        End Try
        Return tCreatedLayout
    End Function
    ''' <summary>
    ''' Builds the layout differently. It takes its own document lock. An existing name gets a
    ''' numbered suffix instead of being replaced. Every template entity except the first viewport
    ''' is cloned, extra viewports are erased afterwards, and the result is recorded in
    ''' tCreatedLayouts.
    ''' </summary>
    Private Function createLayoutOLD(ByVal SourceFile As String, ByVal SourceLayoutName As String, ByVal TargetLayoutName As String, ByVal CarpetBlock As AcScriptObjects_CARPET_BlockToLayout.Carpet) As String
        'allows to create a layout to a mirror layout of the existing one and automatically switches to that new layout
        Dim tCreatedLayout As String = ""
        Dim tVPVariableCurVal As Integer = -1
        Dim tVPVariableName As String = "CREATEVIEWPORTS"
        Dim tVPList As Dictionary(Of String, AcScriptObjects_CARPET_BlockToLayout.Carpet) = New Dictionary(Of String, AcScriptObjects_CARPET_BlockToLayout.Carpet)
        Dim tTargetAngle As Double
        ' tVPList refers to the same dictionary as tCreatedLayouts, so the removals and the final
        ' Add below change that field directly.
        tVPList = tCreatedLayouts
        Try
            Dim AcadDoc As Document = Application.DocumentManager.MdiActiveDocument
            Dim CurDB As Database = AcadDoc.Database
            Dim tEdit As Editor = AcadDoc.Editor
            Dim curTrans As Transaction = Nothing
            Dim tCurLayoutMgr As LayoutManager
            Dim tCurLayoutID As ObjectId = ObjectId.Null
            Dim tNewName As String = TargetLayoutName 'changes if name already exists
            Dim tDBSub As Database = Nothing
            Dim tSubTr As Transaction = Nothing
            Dim tDocLock As DocumentLock = Nothing
            Try
                tVPVariableCurVal = CInt(Application.GetSystemVariable(tVPVariableName))
                If tVPVariableCurVal >= 0 Then
                    If CInt(Application.GetSystemVariable(tVPVariableName)) <> 0 Then
                        Application.SetSystemVariable(tVPVariableName, 0)
                    End If
                End If

                tDocLock = AcadDoc.LockDocument
                curTrans = CurDB.TransactionManager.StartTransaction()
                tCurLayoutMgr = LayoutManager.Current
                Dim tCurLayoutsList As DBDictionary = TryCast(curTrans.GetObject(CurDB.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                Dim tDeleteThese As New List(Of String)

                ' Any layout recorded for the same block reference is deleted, and its entry is
                ' removed after the loop, because a dictionary cannot change while it is being
                ' enumerated.
                For Each tVPK As KeyValuePair(Of String, AcScriptObjects_CARPET_BlockToLayout.Carpet) In tVPList
                    If tVPList.ContainsValue(CarpetBlock) AndAlso tVPK.Value.BlRef = CarpetBlock.BlRef Then 'layout already created for this block -> delete it
                        tCurLayoutMgr.DeleteLayout(tVPK.Key)
                        tDeleteThese.Add(tVPK.Key)
                    End If
                Next
                For Each tDelItm As String In tDeleteThese
                    tVPList.Remove(tDelItm)
                Next
                ' At most 254 layouts are allowed. An existing name gets the first free suffix,
                ' for example "Room" becomes "Room#001", then "Room#002". If suffix 254 is also
                ' taken, the unsuffixed name is used.
                If tCurLayoutMgr.LayoutCount < 255 Then
                    Dim adder As Integer = 1
                    If tCurLayoutsList.Contains(TargetLayoutName) Then
                        If tCurLayoutMgr.GetLayoutId(TargetLayoutName).IsValid Then
                            While (tCurLayoutMgr.GetLayoutId(TargetLayoutName & "#" & Format(adder, "#000")).IsValid)
                                adder += 1
                                If adder >= 255 Then 'only a certain number of layouts is possible
                                    Exit While
                                End If
                            End While
                            If adder < 255 Then
                                tNewName = TargetLayoutName & "#" & Format(adder, "#000")
                            End If
                        End If
                    End If
                    tCurLayoutID = tCurLayoutMgr.CreateLayout(tNewName)
                    Dim tCurLayout As Layout = TryCast(curTrans.GetObject(tCurLayoutID, OpenMode.ForWrite), Layout)
                    Try
                        tDBSub = New Database(False, True)
                        tDBSub.ReadDwgFile(SourceFile, FileOpenMode.OpenForReadAndReadShare, True, "")
                        tDBSub.CloseInput(True)
                        tSubTr = tDBSub.TransactionManager.StartTransaction()
                        Dim SubLayoutDict As DBDictionary = TryCast(tSubTr.GetObject(tDBSub.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)

                        Dim tSourceLayoutID As ObjectId = ObjectId.Null
                        If SubLayoutDict.Contains(SourceLayoutName) Then
                            ' The handle is read from the layout dictionary entry by reflection
                            ' and turned into an object id in the template database.
                            Dim tempvar As Object = SubLayoutDict(SourceLayoutName).GetType().GetProperty("Handle").GetValue(SubLayoutDict(SourceLayoutName))
                            Dim h As Teigha.DatabaseServices.Handle = CType(tempvar, Teigha.DatabaseServices.Handle)
                            tSourceLayoutID = tDBSub.GetObjectId(False, h, 0)

                        Else
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                MessageAdd2("Source Layout '" & SourceLayoutName & "' existiert nicht", Nothing, MsgTypes.All, False, Nothing)
                            Else
                                MessageAdd2("source layout '" & SourceLayoutName & "' does not exist", Nothing, MsgTypes.All, False, Nothing)
                            End If
                            tCreatedLayout = ""
                        End If

                        If tSourceLayoutID.IsValid Then
                            Dim tSourceLayout As Layout = TryCast(tSubTr.GetObject(tSourceLayoutID, OpenMode.ForRead), Layout)
                            tCurLayout.CopyFrom(tSourceLayout)
                            Dim tViewPIDs As ObjectIdCollection = New ObjectIdCollection
                            Dim tSourceLayoutBTR As BlockTableRecord = TryCast(tSubTr.GetObject(tSourceLayout.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                            Dim tVPCount As Integer = 0
                            ' Every entity of the template layout except its first viewport is
                            ' collected, so lines, text and other non-viewport entities are cloned
                            ' along with the viewports.
                            For Each tSourceID As ObjectId In tSourceLayoutBTR
                                If tSourceID.ObjectClass.DxfName = "VIEWPORT" Then
                                    If tVPCount > 0 Then 'drop first hit
                                        tViewPIDs.Add(tSourceID)
                                    End If
                                    tVPCount += 1
                                Else
                                    tViewPIDs.Add(tSourceID)
                                End If
                            Next

                            Dim tIdMapping As New IdMapping
                            CurDB.WblockCloneObjects(tViewPIDs, tCurLayout.BlockTableRecordId, tIdMapping, DuplicateRecordCloning.Ignore, False)

                            Dim tNewVPCount As Integer = 0
                            Dim tNewMasterVPs As New List(Of ObjectId)
                            For Each tCurObjIDInBTR As ObjectId In CType(curTrans.GetObject(tCurLayout.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                                If tCurObjIDInBTR.ObjectClass.DxfName.ToUpper = "VIEWPORT" Then
                                    If tNewVPCount = 0 Then
                                        tNewVPCount += 1
                                    Else
                                        tNewMasterVPs.Add(tCurObjIDInBTR)
                                        tNewVPCount += 1
                                    End If
                                End If
                            Next

                            'create the rotation point on the new layout
                            Dim tBlRef As BlockReference = CType(curTrans.GetObject(CurDB.GetObjectId(False, CarpetBlock.Handle, 0), OpenMode.ForRead), BlockReference)
                            Dim tDrehung As Double = tBlRef.Rotation
                            'always with bounding box
                            Dim tBBLayout As Extents3d = getExtents(tBlRef)
                            Dim tEMaxLayout As Point3d = tBBLayout.MaxPoint
                            Dim tEMinLayout As Point3d = tBBLayout.MinPoint
                            Dim tCenterLayout As Point2d = New Point2d((tEMinLayout.X + tEMaxLayout.X) / 2, (tEMinLayout.Y + tEMaxLayout.Y) / 2)
                            Dim tProcessedVPs As New ObjectIdCollection

                            For Each tNewVPID As ObjectId In tNewMasterVPs
                                tProcessedVPs.Add(tNewVPID)
                                Dim tCurVP As Viewport = CType(curTrans.GetObject(tNewVPID, OpenMode.ForWrite), Viewport)
                                tCurVP.Locked = False

                                tCurVP.ViewCenter = Point2d.Origin 'operating around 0,0

                                'handling angle of block
                                If tBlRef.IsDynamicBlock Then
                                    Dim vDynPropBlockRefs As DynamicBlockReferencePropertyCollection = tBlRef.DynamicBlockReferencePropertyCollection
                                    For Each Prop As DynamicBlockReferenceProperty In vDynPropBlockRefs
                                        If Prop.UnitsType = DynamicBlockReferencePropertyUnitsType.Angular Then
                                            tTargetAngle = -Val(Prop.Value)
                                            Exit For
                                        End If
                                    Next
                                End If
                                Dim tDrehungTgt As Double = tTargetAngle - tDrehung
                                tCurVP.TwistAngle = tDrehungTgt

                                'need for width and lenght of layout vp
                                Dim tVPWidth As Double = tCurVP.Width
                                Dim tVPHeight As Double = tCurVP.Height

                                Dim tVPWidthPS As Double = tVPWidth / tCurVP.CustomScale
                                Dim tVPHeightPS As Double = tVPHeight / tCurVP.CustomScale
                                'the class stores the block values as 1:1
                                Dim tCBlWidth As Double = CarpetBlock.Length 'switch
                                Dim tCBlLength As Double = CarpetBlock.Width

                                Dim tDiffWPS As Double = (tVPWidthPS - tCBlWidth) / 2
                                Dim tDiffLPS As Double = (tVPHeightPS - tCBlLength) / 2

                                Dim tVec2d As Vector2d = New Vector2d(-tDiffWPS, -tDiffLPS)
                                Dim tVec2dRot As Vector2d = tVec2d.RotateBy(Math.PI - tCurVP.TwistAngle)

                                'finaler shift auf 3dpoint mit addition des 2dsvektors
                                tCurVP.ViewTarget = New Point3d(tCenterLayout.X + tVec2dRot.X, tCenterLayout.Y + tVec2dRot.Y, 0)

                                tCurVP.Locked = True
                            Next

                            Debug.Print("SUB CREATELAYOUT reached")
                            If tCurLayoutID.IsValid Then
                                Dim tCurLayoutObj As Layout = CType(curTrans.GetObject(tCurLayoutID, OpenMode.ForRead), Layout)
                                Dim tLayName As String = tCurLayoutObj.LayoutName
                                tCurLayoutMgr.CurrentLayout = tLayName
                            End If
                            curTrans.Commit()
                            curTrans.Dispose()


                            If tCurLayoutID.IsValid Then

                                Dim tVPErase As Boolean = False
                                ' A second transaction erases every viewport on the new layout
                                ' except the first one and those adjusted above. It commits only
                                ' when something was erased and is otherwise just disposed.
                                curTrans = tCurLayoutID.Database.TransactionManager.StartTransaction
                                Dim tCurLayout1 As Layout = CType(curTrans.GetObject(tCurLayoutID, OpenMode.ForRead), Layout)
                                Dim tCurName As String = tCurLayout1.LayoutName
                                Dim tBTRefDel As BlockTableRecord = CType(curTrans.GetObject(tCurLayout1.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                                Dim tSkip As Boolean = False
                                For Each tVPs As ObjectId In tBTRefDel
                                    If tVPs.IsValid AndAlso Not tVPs.IsErased AndAlso tVPs.ObjectClass.DxfName = "VIEWPORT" Then
                                        If Not tSkip Then
                                            tSkip = True
                                        ElseIf Not tProcessedVPs.Contains(tVPs) Then
                                            curTrans.GetObject(tVPs, OpenMode.ForWrite).Erase()
                                            tVPErase = True
                                        End If
                                    End If
                                Next
                                If tVPErase Then
                                    curTrans.Commit()
                                End If
                            End If

                            ' The layout is recorded against its block, so the next call for the
                            ' same block reference deletes this one first.
                            tVPList.Add(tNewName, CarpetBlock)
                            tCreatedLayout = tNewName
                        End If
                    Catch ex As Exception
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            MessageAdd2("Fehler bei Layouterstellung: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
                        Else
                            MessageAdd2("Error during layout creation: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
                        End If

                        tCreatedLayout = ""
                    Finally
                        If tSubTr IsNot Nothing Then
                            tSubTr.Dispose()
                            tSubTr = Nothing
                        End If
                        If tDBSub IsNot Nothing Then
                            tDBSub.Dispose()
                            tDBSub = Nothing
                        End If
                        If curTrans IsNot Nothing Then
                            curTrans.Dispose()
                            curTrans = Nothing
                        End If
                    End Try
                Else
                    'can not add layout if limit is reached
                    tCreatedLayout = ""
                End If
            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler bei Layouterstellung: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
                Else
                    MessageAdd2("Error during layout creation: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
                End If
                tCreatedLayout = ""
                ' Returning from Catch still runs Finally, which restores CREATEVIEWPORTS and
                ' releases the lock.
                Return tCreatedLayout
            Finally
                If tVPVariableCurVal >= 0 Then
                    If Not tVPVariableCurVal = CInt(Application.GetSystemVariable(tVPVariableName)) Then
                        Application.SetSystemVariable(tVPVariableName, tVPVariableCurVal)
                    End If
                End If
                If curTrans IsNot Nothing Then
                    curTrans.Dispose()
                    curTrans = Nothing
                End If
                If tSubTr IsNot Nothing Then
                    tSubTr.Dispose()
                    tSubTr = Nothing
                End If
                If tDocLock IsNot Nothing Then
                    tDocLock.Dispose()
                    tDocLock = Nothing
                End If
            End Try
        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler bei Layouterstellung: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("Error during layout creation: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            End If
            tCreatedLayout = ""
        End Try
        Return tCreatedLayout
    End Function
    ''' <summary>
    ''' Explodes the reference into non-database objects and joins the extents of the curves among
    ''' them. The result has the lower-left and upper-right corners in the reference's coordinate
    ''' space.
    ''' </summary>
    Private Function getExtents(ByRef BlRef As BlockReference) As Extents3d
        ' returns bounding box "extents3d" - point one (left lower) and opposite corner (upper right)
        Dim VectOut As Extents3d = New Extents3d
        Dim ObjColl As New DBObjectCollection
        Dim BoolStart As Boolean = True

        BlRef.Explode(ObjColl)

        ' Only Curve entities count, so text, hatches and nested references add nothing. With no
        ' curves the default Extents3d is returned, which measures as 0 x 0.
        If ObjColl IsNot Nothing AndAlso ObjColl.Count > 0 Then
            For Each Item As Entity In ObjColl
                If TypeOf (Item) Is Curve Then

                    ' Some entities throw when reading their extents
                    Try
                        Dim VectTemp As Extents3d = Item.GeometricExtents
                        If BoolStart = True Then
                            VectOut = New Extents3d(VectTemp.MinPoint, VectTemp.MaxPoint)
                            BoolStart = False
                        Else
                            VectOut.AddExtents(VectTemp)
                        End If
                    Catch ex As Exception
                    End Try

                End If

                ' Exploded objects are not added to any database. Each one is disposed here,
                ' whether or not it was measured.
                Item.Dispose()
            Next
        End If

        Return VectOut
    End Function
    ''' <summary>
    ''' Freezes the named layers in every viewport of the layout except the first one met. It takes
    ''' its own lock, which nests inside any lock the caller already holds.
    ''' </summary>
    Private Function freezeVPLayers(ByVal LayoutName As String, ByVal LayersToFreeze As List(Of String)) As List(Of String)
        'freezes the given layers in all viewports of the layout
        Dim tNonFrozenLayers As New List(Of String)
        Dim AcadDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim CurDB As Database = AcadDoc.Database
        Dim tTr As Transaction = Nothing
        Dim tMissingLayers As List(Of String) = New List(Of String)

        Dim DLock As DocumentLock = Nothing

        Try
            DLock = AcadDoc.LockDocument
            tTr = CurDB.TransactionManager.StartTransaction()

            Dim tLayoutMgr As LayoutManager = LayoutManager.Current
            Dim tLayoutId As ObjectId = tLayoutMgr.GetLayoutId(LayoutName)

            Dim curLayout As Layout = CType(tTr.GetObject(tLayoutId, OpenMode.ForWrite), Layout)

            'Freeze in viewports
            Dim tVPList As New ObjectIdCollection
            Dim tCount As Integer = 0
            For Each tEnt As ObjectId In CType(tTr.GetObject(curLayout.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                If tEnt.ObjectClass.DxfName.ToUpper = "VIEWPORT" Then
                    If tCount = 0 Then
                        tCount += 1
                    Else 'first is always model!?
                        tVPList.Add(tEnt)
                        tCount += 1
                    End If
                End If
            Next
            For Each tViewPort As ObjectId In tVPList
                If tViewPort.IsValid AndAlso Not tViewPort.IsErased Then
                    Dim tVP As Viewport = CType(tTr.GetObject(tViewPort, OpenMode.ForWrite), Viewport)
                    If tVP IsNot Nothing Then
                        Dim tLayersTable As LayerTable = CType(tTr.GetObject(CurDB.LayerTableId, OpenMode.ForWrite), LayerTable)
                        Dim tIDColl As New ObjectIdCollection
                        ' Names the drawing has no layer for are collected once per viewport and
                        ' skipped. Empty names are skipped silently.
                        For Each tLayerN As String In LayersToFreeze
                            If tLayerN.Length > 0 Then
                                If tLayersTable.Has(tLayerN) Then
                                    Dim tLID As ObjectId = tLayersTable.Item(tLayerN)
                                    tIDColl.Add(tLID)
                                Else
                                    tMissingLayers.Add(tLayerN)
                                End If
                            End If
                        Next
                        tVP.FreezeLayersInViewport(tIDColl.GetEnumerator)
                    End If
                End If
            Next

            tTr.Commit()
        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler beim frieren von layern " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("Error freezing layers: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            End If
            tNonFrozenLayers = Nothing
        Finally
            If tTr IsNot Nothing Then
                tTr.Dispose()
                tTr = Nothing
            End If
            If DLock IsNot Nothing Then
                DLock.Dispose()
                DLock = Nothing
            End If
        End Try

        ' Returns an empty list on success and Nothing after an error. The shown callers ignore
        ' the result.
        Return tNonFrozenLayers
    End Function
    ''' <summary>
    ''' Selects every block reference in Model on layers matching the filter and builds the Carpet
    ''' list from them. It also shows the drawing's file name in TB_Current.
    ''' </summary>
    Private Function formUpdateCurrentDrawing(ByVal FilterList As List(Of String), ByVal LayerFilter As String) As SortedList(Of String, AcScriptObjects_CARPET_BlockToLayout.Carpet)
        Dim tNewBlockList As SortedList(Of String, AcScriptObjects_CARPET_BlockToLayout.Carpet) = Nothing
        Dim tSelResult As PromptSelectionResult = Nothing

        If String.IsNullOrWhiteSpace(LayerFilter) Then
            ' A blank layer filter becomes "*", which matches every layer. A wildcard pattern such
            ' as "A-*" lists only blocks on layers starting with "A-".
            LayerFilter = "*"
        End If
        Dim tDocument As Document = Application.DocumentManager.MdiActiveDocument
        Dim tDocLock As DocumentLock = Nothing
        Dim tAcTr As Transaction = Nothing
        Try
            Dim tDB As Database = tDocument.Database
            tDocLock = tDocument.LockDocument
            tAcTr = tDB.TransactionManager.StartTransaction
            TB_Current.Text = IO.Path.GetFileName(tDocument.Name)
            Dim tTVArray(2) As TypedValue
            tTVArray(0) = New TypedValue(DxfCode.Start, "INSERT")
            tTVArray(1) = New TypedValue(DxfCode.LayoutName, "Model")
            tTVArray(2) = New TypedValue(DxfCode.LayerName, LayerFilter)
            Dim tSelFilter As SelectionFilter = New SelectionFilter(tTVArray)
            tSelResult = tDocument.Editor.SelectAll(tSelFilter)
            ' When SelectAll finds nothing, Value is Nothing and Nothing is returned, so the
            ' caller keeps its old list.
            If tSelResult IsNot Nothing AndAlso tSelResult.Value IsNot Nothing Then
                tNewBlockList = generateCarpetList(tSelResult, tAcTr, FilterList)
            End If
        Catch ex As Exception
            tSelResult = Nothing
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler beim Aktualisieren: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("Error during refresh: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            End If
        Finally
            ' The transaction is never committed, because nothing is changed. Disposing it ends
            ' the read.
            If tAcTr IsNot Nothing Then
                tAcTr.Dispose()
                tAcTr = Nothing
            End If
            If tDocLock IsNot Nothing Then
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
        End Try

        Return tNewBlockList
    End Function
    ''' <summary>
    ''' Creates BlockReference Sorted List with check for double names (adds # and a number when the name already exists)
    ''' </summary>
    ''' <param name="Selection">Selection Result as ID's</param>
    ''' <param name="TrAct">Database TransactionManager.startTransaction as Transaction()</param>
    ''' <param name="FilterList">List of filter strings for pre-filtering BlockNames by BlockAttribute Name</param>
    ''' <returns>Sorted list of all blockreferences on the current drawing</returns>
    Private Function generateCarpetList(ByVal Selection As Bricscad.EditorInput.PromptSelectionResult, ByVal TrAct As Transaction, Optional ByVal FilterList As List(Of String) = Nothing) As SortedList(Of String, AcScriptObjects_CARPET_BlockToLayout.Carpet)
        Dim tCarpetList As New SortedList(Of String, AcScriptObjects_CARPET_BlockToLayout.Carpet)
        Try
            Dim tObjIDs() As ObjectId = Selection.Value.GetObjectIds
            For Index As Integer = 0 To tObjIDs.Length - 1
                Dim tObjID As ObjectId = tObjIDs(Index)
                If tObjID.IsValid AndAlso Not tObjID.IsErased Then
                    Dim tBlRef As BlockReference = TryCast(TrAct.GetObject(tObjID, OpenMode.ForRead), BlockReference)
                    'checks attributes if width, length, Color  and name displayed in list exists
                    Dim tLength As Double = 0
                    Dim tWidth As Double = 0
                    Dim tShowName As String = ""
                    Dim tColor As String = ""
                    Dim tL_Unit As String = "" 'L and W are always in the same unit

                    ' The size unit comes from the drawing's INSUNITS. Units not listed leave the
                    ' text empty.
                    Select Case tBlRef.Database.Insunits
                        Case UnitsValue.Millimeters
                            tL_Unit = "mm"
                        Case UnitsValue.Centimeters
                            tL_Unit = "cm"
                        Case UnitsValue.Meters
                            tL_Unit = "m"
                        Case UnitsValue.Undefined
                            tL_Unit = ""
                        Case UnitsValue.Feet
                            tL_Unit = "ft"
                        Case UnitsValue.Inches
                            tL_Unit = "inch"
                        Case Else
                            tL_Unit = ""
                    End Select

                    If Not tBlRef Is Nothing Then ' Guard Clause
                        ' The clone is moved back by the inverse of its block transform, which
                        ' removes insertion point, rotation and scale. So the extents are in the
                        ' block definition's own units. A dynamic block's clone is then turned by
                        ' its negated angular property.
                        Dim tBlRefClone As BlockReference = DirectCast(tBlRef.Clone, BlockReference)
                        Dim tMatrix As Matrix3d = tBlRefClone.BlockTransform
                        Dim tMatrixInverse = tMatrix.Inverse
                        tBlRefClone.TransformBy(tMatrixInverse)
                        If tBlRef.IsDynamicBlock Then
                            Dim vDynPropBlockRefs As DynamicBlockReferencePropertyCollection = tBlRef.DynamicBlockReferencePropertyCollection
                            For Each Prop As DynamicBlockReferenceProperty In vDynPropBlockRefs
                                If Prop.UnitsType = DynamicBlockReferencePropertyUnitsType.Angular Then
                                    tBlRefClone.Rotation = -Val(Prop.Value)
                                    Exit For
                                End If
                            Next
                        End If
                        Dim tExtents3D As Extents3d = getExtents(tBlRefClone)
                        ' Length is the X extent and Width the Y extent, both rounded to six
                        ' decimals.
                        tLength = Math.Round((tExtents3D.MaxPoint.X - tExtents3D.MinPoint.X), 6)
                        tWidth = Math.Round(tExtents3D.MaxPoint.Y - tExtents3D.MinPoint.Y, 6)

                        Dim tDisplayTag As String = ""

                        ' The display tag is taken from TB_DisplayName, then from pDisplayName,
                        ' then "Unbekannt". Its attribute value names the block in the list.
                        If Not String.IsNullOrWhiteSpace(TB_DisplayName.Text) Then
                            tDisplayTag = TB_DisplayName.Text
                        ElseIf Not String.IsNullOrWhiteSpace(pDisplayName) Then
                            tDisplayTag = pDisplayName
                        Else
                            tDisplayTag = "Unbekannt"
                        End If

                        Dim tFilterListToUpper As New List(Of String)
                        For Each tFilterEntry As String In FilterList
                            tFilterListToUpper.Add(tFilterEntry.ToUpper)
                        Next

                        'Guard Clause attributecollection can be nothing!
                        Dim tOkayToAddBlock As Boolean = True
                        ' Tags are compared in upper case. A block with no attribute collection
                        ' passes every filter.
                        If tBlRef.AttributeCollection IsNot Nothing Then
                            Dim tCurAttrNames As New List(Of String) 'list of contained values to check if all given values are contained in block

                            For Each EN As ObjectId In tBlRef.AttributeCollection
                                If EN.IsValid AndAlso Not EN.IsErased Then
                                    Dim AR As AttributeReference = CType(TrAct.GetObject(EN, OpenMode.ForRead), AttributeReference)
                                    tCurAttrNames.Add(AR.Tag.ToUpper)
                                    ' A "FARBE" attribute in any case supplies the colour text.
                                    If AR.Tag.ToUpper = "FARBE" Then
                                        tColor = AR.TextString
                                    End If
                                    If AR.Tag.ToUpper = tDisplayTag.ToUpper Then
                                        tShowName = AR.TextString
                                    End If
                                End If
                            Next
                            'now check if all strings in given list of values exist
                            If tFilterListToUpper IsNot Nothing Then
                                For Each tFilterValue As String In tFilterListToUpper
                                    If Not tCurAttrNames.Contains(tFilterValue) Then
                                        tOkayToAddBlock = False
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        Dim tCarpetClass As AcScriptObjects_CARPET_BlockToLayout.Carpet = New AcScriptObjects_CARPET_BlockToLayout.Carpet(
                            tBlRef, tLength, tWidth, tColor, tShowName, tL_Unit)
                        ' Keys are made unique by numbering. Three blocks showing "A" become "A",
                        ' "A#001" and "A#002".
                        If tCarpetList.ContainsKey(tObjID.OldId.ToString) Then
                            Debug.Print("Key existiert schon ...")
                        Else
                            If tOkayToAddBlock Then
                                If tShowName IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tShowName) Then
                                    Dim tCount As Integer = 1
                                    If tCarpetList.ContainsKey(tShowName) Then
                                        While tCarpetList.ContainsKey(tShowName & "#" & Format(tCount, "#000"))
                                            tCount += 1
                                            ' Suffixes stop at #999. A block whose name is already
                                            ' taken at #999 is not added.
                                            If tCount >= 1000 Then
                                                Exit While
                                            End If
                                        End While
                                        If tCount < 1000 Then
                                            tCarpetList.Add(tShowName & "#" & Format(tCount, "#000"), tCarpetClass)
                                        End If
                                    Else
                                        tCarpetList.Add(tShowName, tCarpetClass)
                                    End If
                                Else
                                    ' A block without a display value is keyed by the text of its
                                    ' OldId.
                                    tCarpetList.Add(tObjID.OldId.ToString, tCarpetClass)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler beim Sammeln der Blöcke: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("Error while collecting blocks: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            End If
            tCarpetList = Nothing
        End Try

        Return tCarpetList
    End Function
    ''' <summary>
    ''' Makes the layout with the given name current, reporting a missing layout as a message. The
    ''' transaction is committed only on success.
    ''' </summary>
    Private Function redirectLayout(ByVal TargetBlRef As String) As Boolean
        Dim tSuccess As Boolean = True
        Dim tDocument As Document = Application.DocumentManager.MdiActiveDocument
        Dim tDB As Database = tDocument.Database
        Dim tDocLock As DocumentLock = Nothing
        Dim tTrX As Transaction = Nothing

        Try
            tDocLock = tDocument.LockDocument
            tTrX = tDB.TransactionManager.StartTransaction
            Dim tCurLayoutMgr As LayoutManager = LayoutManager.Current
            Dim tTargetLayoutID As ObjectId = tCurLayoutMgr.GetLayoutId(TargetBlRef)
            If tTargetLayoutID.IsValid AndAlso Not tTargetLayoutID.IsErased Then
                tCurLayoutMgr.CurrentLayout = TargetBlRef
            Else
                'Layout existiert noch nicht
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Layout existiert für diesen Block noch nicht", Nothing, MsgTypes.All, False, Nothing)
                Else
                    MessageAdd2("Layout does not exist for this block yet", Nothing, MsgTypes.All, False, Nothing)
                End If
                tSuccess = False
            End If
            If tSuccess Then
                tTrX.Commit()
            End If
        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Layoutwechsel fehler: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("Error while switching layout: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            End If
            tSuccess = False
        Finally
            If tTrX IsNot Nothing Then
                tTrX.Dispose()
                tTrX = Nothing
            End If
            If tDocLock IsNot Nothing Then
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
        End Try
        Return tSuccess

    End Function
    ''' <summary>
    ''' Switches to model space, centres the view on the block's extents with a margin, and
    ''' highlights the block.
    ''' </summary>
    Private Function zoomToObject(ByVal TargetBlRef As AcScriptObjects_CARPET_BlockToLayout.Carpet) As Boolean
        Dim tSuccess As Boolean = True
        Dim tDocument As Document = Application.DocumentManager.MdiActiveDocument
        Dim tDB As Database = tDocument.Database
        Dim tDocLock As DocumentLock = Nothing
        Dim tTrX As Transaction = Nothing
        Dim tEditor As Editor = tDocument.Editor

        Try
            tDocLock = tDocument.LockDocument
            tTrX = tDB.TransactionManager.StartTransaction
            Dim tCurLayoutMgr As LayoutManager = LayoutManager.Current
            tCurLayoutMgr.CurrentLayout = "model"
            'view around the blockreference with padding
            Dim tBlRef As BlockReference = CType(tTrX.GetObject(tDB.GetObjectId(False, TargetBlRef.Handle, 0), OpenMode.ForRead), BlockReference)
            Dim tBBoxExt As Extents3d = tBlRef.GeometricExtents
            Dim tEMax As Point3d = tBBoxExt.MaxPoint
            Dim tEMin As Point3d = tBBoxExt.MinPoint
            Dim tCenter As Point2d = New Point2d((tEMax.X + tEMin.X) / 2, (tEMax.Y + tEMin.Y) / 2)

            Dim tNewView As ViewTableRecord = New ViewTableRecord
            ' The view is 10/7 of the block's extents, so the block fills about 70% of it. For
            ' example, extents of 700 x 350 give a view of 1000 x 500.
            tNewView.Height = (tEMax.Y - tEMin.Y) * 10 / 7
            tNewView.Width = (tEMax.X - tEMin.X) * 10 / 7

            ' With CenterPoint at the origin, the view target alone puts the block's centre in the
            ' middle of the screen.
            tNewView.Target = New Point3d(tCenter.X, tCenter.Y, 0)
            tNewView.CenterPoint = Point2d.Origin

            tEditor.SetCurrentView(tNewView)
            tBlRef.Highlight()

            tTrX.Commit()

        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler beim Zoomen: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            Else
                MessageAdd2("Error during zoom: " & ex.Message, Nothing, MsgTypes.All, False, Nothing)
            End If
            tSuccess = False
        Finally
            If tTrX IsNot Nothing Then
                tTrX.Dispose()
                tTrX = Nothing
            End If
            If tDocLock IsNot Nothing Then
                tDocLock.Dispose()
                tDocLock = Nothing
            End If
        End Try
        Return tSuccess
    End Function

#End Region

    ''' <summary>
    ''' Runs on every change to the path box, including each typed character. A path that is not an
    ''' existing file only leaves the list empty.
    ''' </summary>
    Private Sub TB_LayoutsPath_TextChanged(sender As Object, e As EventArgs) Handles TB_LayoutsPath.TextChanged
        LB_Layouts.Items.Clear()
        B_ImportLayouts_Click(sender, e)
    End Sub
End Class
