<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_CARPET_BlockToLayout
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(F_CARPET_BlockToLayout))
        Me.PG_Carpet = New System.Windows.Forms.PropertyGrid()
        Me.B_ImportLayouts = New System.Windows.Forms.Button()
        Me.LB_Layouts = New System.Windows.Forms.ListBox()
        Me.TB_LayoutsPath = New System.Windows.Forms.TextBox()
        Me.PG_Layout = New System.Windows.Forms.PropertyGrid()
        Me.LB_Blocks = New System.Windows.Forms.ListBox()
        Me.B_CreateLayout = New System.Windows.Forms.Button()
        Me.L_TemplateFile = New System.Windows.Forms.Label()
        Me.TB_Current = New System.Windows.Forms.TextBox()
        Me.L_CurrentDrawing = New System.Windows.Forms.Label()
        Me.B_RefreshCurrent = New System.Windows.Forms.Button()
        Me.B_CreateAllLayouts = New System.Windows.Forms.Button()
        Me.TTMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.CB_Details = New System.Windows.Forms.CheckBox()
        Me.TB_Filter1 = New System.Windows.Forms.TextBox()
        Me.TB_Filter2 = New System.Windows.Forms.TextBox()
        Me.B_FileBrowser = New System.Windows.Forms.Button()
        Me.B_JumpToLayout = New System.Windows.Forms.Button()
        Me.B_Zoom = New System.Windows.Forms.Button()
        Me.TB_DisplayName = New System.Windows.Forms.TextBox()
        Me.L_AttrFilter = New System.Windows.Forms.Label()
        Me.L_DisplayName = New System.Windows.Forms.Label()
        Me.TB_LayerFilter = New System.Windows.Forms.TextBox()
        Me.L_LayerFilter = New System.Windows.Forms.Label()
        Me.TB_NoFittingLayout = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'PG_Carpet
        '
        Me.PG_Carpet.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.PG_Carpet.Location = New System.Drawing.Point(648, 102)
        Me.PG_Carpet.Name = "PG_Carpet"
        Me.PG_Carpet.Size = New System.Drawing.Size(205, 421)
        Me.PG_Carpet.TabIndex = 4
        Me.PG_Carpet.ToolbarVisible = False
        Me.TTMain.SetToolTip(Me.PG_Carpet, "Detailinformationen für ausgewähltes Layout.")
        Me.PG_Carpet.Visible = False
        '
        'B_ImportLayouts
        '
        Me.B_ImportLayouts.Location = New System.Drawing.Point(647, 41)
        Me.B_ImportLayouts.Name = "B_ImportLayouts"
        Me.B_ImportLayouts.Size = New System.Drawing.Size(82, 20)
        Me.B_ImportLayouts.TabIndex = 10
        Me.B_ImportLayouts.Text = "Neu Laden"
        Me.TTMain.SetToolTip(Me.B_ImportLayouts, "Lädt die Layouts aus der ausgewählten Datei.")
        Me.B_ImportLayouts.UseVisualStyleBackColor = True
        '
        'LB_Layouts
        '
        Me.LB_Layouts.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LB_Layouts.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LB_Layouts.FormattingEnabled = True
        Me.LB_Layouts.IntegralHeight = False
        Me.LB_Layouts.Location = New System.Drawing.Point(356, 42)
        Me.LB_Layouts.Name = "LB_Layouts"
        Me.LB_Layouts.Size = New System.Drawing.Size(290, 432)
        Me.LB_Layouts.TabIndex = 11
        Me.TTMain.SetToolTip(Me.LB_Layouts, "Liste der Layouts in der Vorlagedatei.")
        '
        'TB_LayoutsPath
        '
        Me.TB_LayoutsPath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TB_LayoutsPath.Location = New System.Drawing.Point(356, 21)
        Me.TB_LayoutsPath.Name = "TB_LayoutsPath"
        Me.TB_LayoutsPath.Size = New System.Drawing.Size(345, 20)
        Me.TB_LayoutsPath.TabIndex = 12
        Me.TTMain.SetToolTip(Me.TB_LayoutsPath, "Vorlagedatei, aus welcher die Layouts in die aktuelle" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Zeichnung importiert werden sollen.")
        '
        'PG_Layout
        '
        Me.PG_Layout.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.PG_Layout.Location = New System.Drawing.Point(859, 102)
        Me.PG_Layout.Name = "PG_Layout"
        Me.PG_Layout.Size = New System.Drawing.Size(198, 421)
        Me.PG_Layout.TabIndex = 13
        Me.PG_Layout.ToolbarVisible = False
        Me.TTMain.SetToolTip(Me.PG_Layout, "Detailinformationen für ausgewählten Block.")
        Me.PG_Layout.Visible = False
        '
        'LB_Blocks
        '
        Me.LB_Blocks.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LB_Blocks.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LB_Blocks.FormattingEnabled = True
        Me.LB_Blocks.IntegralHeight = False
        Me.LB_Blocks.Location = New System.Drawing.Point(3, 42)
        Me.LB_Blocks.Margin = New System.Windows.Forms.Padding(2)
        Me.LB_Blocks.Name = "LB_Blocks"
        Me.LB_Blocks.Size = New System.Drawing.Size(232, 432)
        Me.LB_Blocks.TabIndex = 14
        Me.TTMain.SetToolTip(Me.LB_Blocks, "Liste der ausgewählten Blöcke für welche" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " ein Layout angelegt werden soll")
        '
        'B_CreateLayout
        '
        Me.B_CreateLayout.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.B_CreateLayout.Location = New System.Drawing.Point(99, 474)
        Me.B_CreateLayout.Margin = New System.Windows.Forms.Padding(2)
        Me.B_CreateLayout.Name = "B_CreateLayout"
        Me.B_CreateLayout.Size = New System.Drawing.Size(548, 25)
        Me.B_CreateLayout.TabIndex = 15
        Me.B_CreateLayout.Text = "Layout Erstellen (einzeln)"
        Me.TTMain.SetToolTip(Me.B_CreateLayout, "Erstellen des ausgewählten Layouts für den ausgewählten Block")
        Me.B_CreateLayout.UseVisualStyleBackColor = True
        '
        'L_TemplateFile
        '
        Me.L_TemplateFile.Location = New System.Drawing.Point(354, 4)
        Me.L_TemplateFile.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.L_TemplateFile.Name = "L_TemplateFile"
        Me.L_TemplateFile.Size = New System.Drawing.Size(252, 15)
        Me.L_TemplateFile.TabIndex = 16
        Me.L_TemplateFile.Text = "Zeichnung mit Vorlagelayouts:"
        '
        'TB_Current
        '
        Me.TB_Current.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TB_Current.Location = New System.Drawing.Point(3, 21)
        Me.TB_Current.Name = "TB_Current"
        Me.TB_Current.Size = New System.Drawing.Size(314, 20)
        Me.TB_Current.TabIndex = 17
        Me.TTMain.SetToolTip(Me.TB_Current, "Aktuelle Zeichnung, in welche die Layouts aus" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "der Vorlagedatei importiert werden.")
        '
        'L_CurrentDrawing
        '
        Me.L_CurrentDrawing.Location = New System.Drawing.Point(0, 4)
        Me.L_CurrentDrawing.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.L_CurrentDrawing.Name = "L_CurrentDrawing"
        Me.L_CurrentDrawing.Size = New System.Drawing.Size(252, 15)
        Me.L_CurrentDrawing.TabIndex = 18
        Me.L_CurrentDrawing.Text = "Aktuelle Zeichnung"
        '
        'B_RefreshCurrent
        '
        Me.B_RefreshCurrent.Location = New System.Drawing.Point(236, 252)
        Me.B_RefreshCurrent.Margin = New System.Windows.Forms.Padding(2)
        Me.B_RefreshCurrent.Name = "B_RefreshCurrent"
        Me.B_RefreshCurrent.Size = New System.Drawing.Size(82, 22)
        Me.B_RefreshCurrent.TabIndex = 19
        Me.B_RefreshCurrent.Text = "Neu Laden"
        Me.TTMain.SetToolTip(Me.B_RefreshCurrent, "Aktualisiert den aktuellen Zeichnungsnamen")
        Me.B_RefreshCurrent.UseVisualStyleBackColor = True
        '
        'B_CreateAllLayouts
        '
        Me.B_CreateAllLayouts.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.B_CreateAllLayouts.Location = New System.Drawing.Point(99, 499)
        Me.B_CreateAllLayouts.Margin = New System.Windows.Forms.Padding(2)
        Me.B_CreateAllLayouts.Name = "B_CreateAllLayouts"
        Me.B_CreateAllLayouts.Size = New System.Drawing.Size(548, 25)
        Me.B_CreateAllLayouts.TabIndex = 20
        Me.B_CreateAllLayouts.Text = "Layout Erstellen (gesamt)"
        Me.TTMain.SetToolTip(Me.B_CreateAllLayouts, "Erstellen von einem Layout für jeden Block in der Liste. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Für jeden Block wird a" & _
        "utomatisch ein ideales Layout ausgewählt.")
        Me.B_CreateAllLayouts.UseVisualStyleBackColor = True
        '
        'CB_Details
        '
        Me.CB_Details.Appearance = System.Windows.Forms.Appearance.Button
        Me.CB_Details.Location = New System.Drawing.Point(647, 82)
        Me.CB_Details.Name = "CB_Details"
        Me.CB_Details.Size = New System.Drawing.Size(82, 20)
        Me.CB_Details.TabIndex = 22
        Me.CB_Details.Text = "Details"
        Me.CB_Details.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.TTMain.SetToolTip(Me.CB_Details, "Schaltet Detailansicht für ausgewählte Blöcke und Layouts ein und aus.")
        Me.CB_Details.UseVisualStyleBackColor = True
        '
        'TB_Filter1
        '
        Me.TB_Filter1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TB_Filter1.Location = New System.Drawing.Point(237, 151)
        Me.TB_Filter1.Name = "TB_Filter1"
        Me.TB_Filter1.Size = New System.Drawing.Size(81, 20)
        Me.TB_Filter1.TabIndex = 23
        Me.TTMain.SetToolTip(Me.TB_Filter1, "Es werden nur Blöcke angezeigt welche die hier angegebenen" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Attribute besitzen." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        '
        'TB_Filter2
        '
        Me.TB_Filter2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TB_Filter2.Location = New System.Drawing.Point(237, 172)
        Me.TB_Filter2.Name = "TB_Filter2"
        Me.TB_Filter2.Size = New System.Drawing.Size(81, 20)
        Me.TB_Filter2.TabIndex = 24
        Me.TTMain.SetToolTip(Me.TB_Filter2, "Es werden nur Blöcke angezeigt welche die hier angegebenen" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Attribute besitzen.")
        '
        'B_FileBrowser
        '
        Me.B_FileBrowser.Image = CType(resources.GetObject("B_FileBrowser.Image"), System.Drawing.Image)
        Me.B_FileBrowser.Location = New System.Drawing.Point(701, 20)
        Me.B_FileBrowser.Name = "B_FileBrowser"
        Me.B_FileBrowser.Size = New System.Drawing.Size(28, 22)
        Me.B_FileBrowser.TabIndex = 26
        Me.TTMain.SetToolTip(Me.B_FileBrowser, "Wählen einer neuen Vorlage für die Layouts")
        Me.B_FileBrowser.UseVisualStyleBackColor = True
        '
        'B_JumpToLayout
        '
        Me.B_JumpToLayout.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.B_JumpToLayout.Location = New System.Drawing.Point(235, 452)
        Me.B_JumpToLayout.Name = "B_JumpToLayout"
        Me.B_JumpToLayout.Size = New System.Drawing.Size(82, 23)
        Me.B_JumpToLayout.TabIndex = 27
        Me.B_JumpToLayout.Text = "Zum Layout"
        Me.TTMain.SetToolTip(Me.B_JumpToLayout, "Wenn bereits ein Layout für den ausgewählten" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Block erstellt wurde, wird dieses" & _
        " geöffnet.")
        Me.B_JumpToLayout.UseVisualStyleBackColor = True
        '
        'B_Zoom
        '
        Me.B_Zoom.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.B_Zoom.Image = CType(resources.GetObject("B_Zoom.Image"), System.Drawing.Image)
        Me.B_Zoom.Location = New System.Drawing.Point(235, 431)
        Me.B_Zoom.Name = "B_Zoom"
        Me.B_Zoom.Size = New System.Drawing.Size(28, 22)
        Me.B_Zoom.TabIndex = 28
        Me.TTMain.SetToolTip(Me.B_Zoom, "Zeigt den ausgewählten Block in der")
        Me.B_Zoom.UseVisualStyleBackColor = True
        '
        'TB_DisplayName
        '
        Me.TB_DisplayName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TB_DisplayName.Location = New System.Drawing.Point(236, 100)
        Me.TB_DisplayName.Name = "TB_DisplayName"
        Me.TB_DisplayName.Size = New System.Drawing.Size(81, 20)
        Me.TB_DisplayName.TabIndex = 29
        Me.TTMain.SetToolTip(Me.TB_DisplayName, "Name des Blockattributs, dessen Inhalt als Anzeigename für die Liste aller Blöcke" & _
        " verwendet werden soll." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Wenn leer oder das Attribut keine Inhalt hat, wird die ObjectID verwendet.")
        '
        'L_AttrFilter
        '
        Me.L_AttrFilter.Location = New System.Drawing.Point(236, 135)
        Me.L_AttrFilter.MinimumSize = New System.Drawing.Size(81, 13)
        Me.L_AttrFilter.Name = "L_AttrFilter"
        Me.L_AttrFilter.Size = New System.Drawing.Size(81, 13)
        Me.L_AttrFilter.TabIndex = 25
        Me.L_AttrFilter.Text = "Attributfilter"
        '
        'L_DisplayName
        '
        Me.L_DisplayName.Location = New System.Drawing.Point(236, 71)
        Me.L_DisplayName.MinimumSize = New System.Drawing.Size(81, 13)
        Me.L_DisplayName.Name = "L_DisplayName"
        Me.L_DisplayName.Size = New System.Drawing.Size(82, 28)
        Me.L_DisplayName.TabIndex = 30
        Me.L_DisplayName.Text = "Attribut zum Anzeigen:"
        '
        'TB_LayerFilter
        '
        Me.TB_LayerFilter.Location = New System.Drawing.Point(236, 227)
        Me.TB_LayerFilter.Name = "TB_LayerFilter"
        Me.TB_LayerFilter.Size = New System.Drawing.Size(82, 20)
        Me.TB_LayerFilter.TabIndex = 33
        '
        'L_LayerFilter
        '
        Me.L_LayerFilter.Location = New System.Drawing.Point(236, 210)
        Me.L_LayerFilter.Name = "L_LayerFilter"
        Me.L_LayerFilter.Size = New System.Drawing.Size(81, 13)
        Me.L_LayerFilter.TabIndex = 34
        Me.L_LayerFilter.Text = "Layerfilter"
        '
        'TB_NoFittingLayout
        '
        Me.TB_NoFittingLayout.BackColor = System.Drawing.SystemColors.Info
        Me.TB_NoFittingLayout.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TB_NoFittingLayout.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.TB_NoFittingLayout.Location = New System.Drawing.Point(462, 82)
        Me.TB_NoFittingLayout.Multiline = True
        Me.TB_NoFittingLayout.Name = "TB_NoFittingLayout"
        Me.TB_NoFittingLayout.ReadOnly = True
        Me.TB_NoFittingLayout.Size = New System.Drawing.Size(179, 110)
        Me.TB_NoFittingLayout.TabIndex = 35
        Me.TB_NoFittingLayout.Text = Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Kein passendes Layout" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "gefunden (zur Id" & _
    "entifikation ggf. rechts" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "auf ""Details"" klicken)"
        Me.TB_NoFittingLayout.Visible = False
        '
        'F_CARPET_BlockToLayout
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(731, 527)
        Me.Controls.Add(Me.TB_NoFittingLayout)
        Me.Controls.Add(Me.L_LayerFilter)
        Me.Controls.Add(Me.TB_LayerFilter)
        Me.Controls.Add(Me.TB_DisplayName)
        Me.Controls.Add(Me.B_Zoom)
        Me.Controls.Add(Me.B_JumpToLayout)
        Me.Controls.Add(Me.B_FileBrowser)
        Me.Controls.Add(Me.TB_Filter2)
        Me.Controls.Add(Me.TB_Filter1)
        Me.Controls.Add(Me.CB_Details)
        Me.Controls.Add(Me.B_CreateAllLayouts)
        Me.Controls.Add(Me.B_RefreshCurrent)
        Me.Controls.Add(Me.TB_Current)
        Me.Controls.Add(Me.B_CreateLayout)
        Me.Controls.Add(Me.LB_Blocks)
        Me.Controls.Add(Me.PG_Layout)
        Me.Controls.Add(Me.TB_LayoutsPath)
        Me.Controls.Add(Me.LB_Layouts)
        Me.Controls.Add(Me.B_ImportLayouts)
        Me.Controls.Add(Me.PG_Carpet)
        Me.Controls.Add(Me.L_AttrFilter)
        Me.Controls.Add(Me.L_CurrentDrawing)
        Me.Controls.Add(Me.L_TemplateFile)
        Me.Controls.Add(Me.L_DisplayName)
        Me.MinimumSize = New System.Drawing.Size(747, 408)
        Me.Name = "F_CARPET_BlockToLayout"
        Me.Padding = New System.Windows.Forms.Padding(10)
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "TORTERIO_BlockToLayout"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PG_Carpet As PropertyGrid
    Friend WithEvents B_ImportLayouts As Button
    Friend WithEvents LB_Layouts As ListBox
    Friend WithEvents TB_LayoutsPath As TextBox
    Friend WithEvents PG_Layout As PropertyGrid
    Friend WithEvents LB_Blocks As ListBox
    Friend WithEvents B_CreateLayout As Button
    Friend WithEvents TTMain As ToolTip
    Friend WithEvents L_TemplateFile As Label
    Friend WithEvents TB_Current As TextBox
    Friend WithEvents L_CurrentDrawing As Label
    Friend WithEvents B_RefreshCurrent As Button
    Friend WithEvents B_CreateAllLayouts As Button
    Friend WithEvents CB_Details As CheckBox
    Friend WithEvents TB_Filter1 As TextBox
    Friend WithEvents TB_Filter2 As TextBox
    Friend WithEvents L_AttrFilter As Label
    Friend WithEvents B_FileBrowser As Button
    Friend WithEvents B_JumpToLayout As Button
    Friend WithEvents B_Zoom As Button
    Friend WithEvents TB_DisplayName As TextBox
    Friend WithEvents L_DisplayName As Label
    Friend WithEvents TB_LayerFilter As TextBox
    Friend WithEvents L_LayerFilter As Label
    Friend WithEvents TB_NoFittingLayout As TextBox
End Class
