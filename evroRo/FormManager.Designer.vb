<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormManager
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormManager))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ButtonFileOpen = New System.Windows.Forms.ToolStripButton()
        Me.ButtonFileSave = New System.Windows.Forms.ToolStripButton()
        Me.toolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.ButtonEditCut = New System.Windows.Forms.ToolStripButton()
        Me.ButtonEditCopy = New System.Windows.Forms.ToolStripButton()
        Me.ButtonEditPaste = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.TableConnections = New System.Windows.Forms.DataGridView()
        Me.PanelTopLine = New System.Windows.Forms.Panel()
        Me.MenuItemFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemFileOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemFileReopen = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolStripSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.MenuItemFileSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemFileClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.MenuItemFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemEditCut = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemEditCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemEditPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.MenuItemSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemHelpContents = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.MenuItemHelpAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.MenuItemOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemInterfaceLanguage = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemLanguageEnglish = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemLanguageFrench = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemLanguageItalian = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemLanguageRussian = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ColumnName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnRefreshInterval = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnNextRequestDelay = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnDataStartTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnDataEndTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnLoadEndTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnLoadOnSaturday = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.ColumnLoadOnSunday = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.ColumnAuthProvider = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.StatusStrip1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        CType(Me.TableConnections, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 420)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(624, 22)
        Me.StatusStrip1.TabIndex = 1
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(101, 17)
        Me.ToolStripStatusLabel1.Text = "Opened file name"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ButtonFileOpen, Me.ButtonFileSave, Me.toolStripSeparator6, Me.ButtonEditCut, Me.ButtonEditCopy, Me.ButtonEditPaste, Me.ToolStripSeparator2})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.ToolStrip1.Size = New System.Drawing.Size(624, 25)
        Me.ToolStrip1.TabIndex = 2
        Me.ToolStrip1.TabStop = True
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ButtonFileOpen
        '
        Me.ButtonFileOpen.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ButtonFileOpen.Image = CType(resources.GetObject("ButtonFileOpen.Image"), System.Drawing.Image)
        Me.ButtonFileOpen.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonFileOpen.Name = "ButtonFileOpen"
        Me.ButtonFileOpen.Size = New System.Drawing.Size(23, 22)
        Me.ButtonFileOpen.Text = "&Open"
        '
        'ButtonFileSave
        '
        Me.ButtonFileSave.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ButtonFileSave.Image = CType(resources.GetObject("ButtonFileSave.Image"), System.Drawing.Image)
        Me.ButtonFileSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonFileSave.Name = "ButtonFileSave"
        Me.ButtonFileSave.Size = New System.Drawing.Size(23, 22)
        Me.ButtonFileSave.Text = "&Save"
        '
        'toolStripSeparator6
        '
        Me.toolStripSeparator6.Name = "toolStripSeparator6"
        Me.toolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'ButtonEditCut
        '
        Me.ButtonEditCut.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ButtonEditCut.Image = CType(resources.GetObject("ButtonEditCut.Image"), System.Drawing.Image)
        Me.ButtonEditCut.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonEditCut.Name = "ButtonEditCut"
        Me.ButtonEditCut.Size = New System.Drawing.Size(23, 22)
        Me.ButtonEditCut.Text = "C&ut"
        '
        'ButtonEditCopy
        '
        Me.ButtonEditCopy.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ButtonEditCopy.Image = CType(resources.GetObject("ButtonEditCopy.Image"), System.Drawing.Image)
        Me.ButtonEditCopy.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonEditCopy.Name = "ButtonEditCopy"
        Me.ButtonEditCopy.Size = New System.Drawing.Size(23, 22)
        Me.ButtonEditCopy.Text = "&Copy"
        '
        'ButtonEditPaste
        '
        Me.ButtonEditPaste.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ButtonEditPaste.Image = CType(resources.GetObject("ButtonEditPaste.Image"), System.Drawing.Image)
        Me.ButtonEditPaste.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonEditPaste.Name = "ButtonEditPaste"
        Me.ButtonEditPaste.Size = New System.Drawing.Size(23, 22)
        Me.ButtonEditPaste.Text = "&Paste"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'TableConnections
        '
        Me.TableConnections.AllowUserToAddRows = False
        Me.TableConnections.AllowUserToDeleteRows = False
        Me.TableConnections.AllowUserToResizeRows = False
        Me.TableConnections.BackgroundColor = System.Drawing.SystemColors.ControlLightLight
        Me.TableConnections.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TableConnections.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        Me.TableConnections.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.TableConnections.ColumnHeadersHeight = 24
        Me.TableConnections.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.TableConnections.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnName, Me.ColumnRefreshInterval, Me.ColumnNextRequestDelay, Me.ColumnDataStartTime, Me.ColumnDataEndTime, Me.ColumnLoadEndTime, Me.ColumnLoadOnSaturday, Me.ColumnLoadOnSunday, Me.ColumnAuthProvider})
        Me.TableConnections.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableConnections.GridColor = System.Drawing.SystemColors.ControlLight
        Me.TableConnections.Location = New System.Drawing.Point(0, 49)
        Me.TableConnections.Name = "TableConnections"
        Me.TableConnections.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.TableConnections.RowHeadersVisible = False
        Me.TableConnections.RowHeadersWidth = 22
        Me.TableConnections.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.TableConnections.Size = New System.Drawing.Size(624, 371)
        Me.TableConnections.TabIndex = 3
        '
        'PanelTopLine
        '
        Me.PanelTopLine.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.PanelTopLine.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelTopLine.Location = New System.Drawing.Point(0, 49)
        Me.PanelTopLine.Name = "PanelTopLine"
        Me.PanelTopLine.Size = New System.Drawing.Size(624, 1)
        Me.PanelTopLine.TabIndex = 4
        '
        'MenuItemFile
        '
        Me.MenuItemFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemFileOpen, Me.MenuItemFileReopen, Me.toolStripSeparator, Me.MenuItemFileSave, Me.MenuItemFileClose, Me.toolStripSeparator1, Me.MenuItemFileExit})
        Me.MenuItemFile.Name = "MenuItemFile"
        Me.MenuItemFile.Size = New System.Drawing.Size(37, 20)
        Me.MenuItemFile.Text = "&File"
        '
        'MenuItemFileOpen
        '
        Me.MenuItemFileOpen.Image = CType(resources.GetObject("MenuItemFileOpen.Image"), System.Drawing.Image)
        Me.MenuItemFileOpen.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.MenuItemFileOpen.Name = "MenuItemFileOpen"
        Me.MenuItemFileOpen.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.MenuItemFileOpen.Size = New System.Drawing.Size(152, 22)
        Me.MenuItemFileOpen.Text = "&Open"
        '
        'MenuItemFileReopen
        '
        Me.MenuItemFileReopen.Name = "MenuItemFileReopen"
        Me.MenuItemFileReopen.Size = New System.Drawing.Size(152, 22)
        Me.MenuItemFileReopen.Text = "&Reopen"
        '
        'toolStripSeparator
        '
        Me.toolStripSeparator.Name = "toolStripSeparator"
        Me.toolStripSeparator.Size = New System.Drawing.Size(149, 6)
        '
        'MenuItemFileSave
        '
        Me.MenuItemFileSave.Image = CType(resources.GetObject("MenuItemFileSave.Image"), System.Drawing.Image)
        Me.MenuItemFileSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.MenuItemFileSave.Name = "MenuItemFileSave"
        Me.MenuItemFileSave.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.MenuItemFileSave.Size = New System.Drawing.Size(152, 22)
        Me.MenuItemFileSave.Text = "&Save"
        '
        'MenuItemFileClose
        '
        Me.MenuItemFileClose.Name = "MenuItemFileClose"
        Me.MenuItemFileClose.Size = New System.Drawing.Size(152, 22)
        Me.MenuItemFileClose.Text = "&Close"
        '
        'toolStripSeparator1
        '
        Me.toolStripSeparator1.Name = "toolStripSeparator1"
        Me.toolStripSeparator1.Size = New System.Drawing.Size(149, 6)
        '
        'MenuItemFileExit
        '
        Me.MenuItemFileExit.Name = "MenuItemFileExit"
        Me.MenuItemFileExit.Size = New System.Drawing.Size(152, 22)
        Me.MenuItemFileExit.Text = "E&xit"
        '
        'MenuItemEdit
        '
        Me.MenuItemEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemEditCut, Me.MenuItemEditCopy, Me.MenuItemEditPaste, Me.toolStripSeparator4, Me.MenuItemSelectAll})
        Me.MenuItemEdit.Name = "MenuItemEdit"
        Me.MenuItemEdit.Size = New System.Drawing.Size(39, 20)
        Me.MenuItemEdit.Text = "&Edit"
        '
        'MenuItemEditCut
        '
        Me.MenuItemEditCut.Image = CType(resources.GetObject("MenuItemEditCut.Image"), System.Drawing.Image)
        Me.MenuItemEditCut.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.MenuItemEditCut.Name = "MenuItemEditCut"
        Me.MenuItemEditCut.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.MenuItemEditCut.Size = New System.Drawing.Size(152, 22)
        Me.MenuItemEditCut.Text = "Cu&t"
        '
        'MenuItemEditCopy
        '
        Me.MenuItemEditCopy.Image = CType(resources.GetObject("MenuItemEditCopy.Image"), System.Drawing.Image)
        Me.MenuItemEditCopy.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.MenuItemEditCopy.Name = "MenuItemEditCopy"
        Me.MenuItemEditCopy.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.MenuItemEditCopy.Size = New System.Drawing.Size(152, 22)
        Me.MenuItemEditCopy.Text = "&Copy"
        '
        'MenuItemEditPaste
        '
        Me.MenuItemEditPaste.Image = CType(resources.GetObject("MenuItemEditPaste.Image"), System.Drawing.Image)
        Me.MenuItemEditPaste.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.MenuItemEditPaste.Name = "MenuItemEditPaste"
        Me.MenuItemEditPaste.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.MenuItemEditPaste.Size = New System.Drawing.Size(152, 22)
        Me.MenuItemEditPaste.Text = "&Paste"
        '
        'toolStripSeparator4
        '
        Me.toolStripSeparator4.Name = "toolStripSeparator4"
        Me.toolStripSeparator4.Size = New System.Drawing.Size(149, 6)
        '
        'MenuItemSelectAll
        '
        Me.MenuItemSelectAll.Name = "MenuItemSelectAll"
        Me.MenuItemSelectAll.Size = New System.Drawing.Size(152, 22)
        Me.MenuItemSelectAll.Text = "Select &All"
        '
        'MenuItemHelp
        '
        Me.MenuItemHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemHelpContents, Me.toolStripSeparator5, Me.MenuItemHelpAbout})
        Me.MenuItemHelp.Name = "MenuItemHelp"
        Me.MenuItemHelp.Size = New System.Drawing.Size(44, 20)
        Me.MenuItemHelp.Text = "&Help"
        '
        'MenuItemHelpContents
        '
        Me.MenuItemHelpContents.Image = Global.evroRo.My.Resources.Resources.help
        Me.MenuItemHelpContents.Name = "MenuItemHelpContents"
        Me.MenuItemHelpContents.Size = New System.Drawing.Size(208, 22)
        Me.MenuItemHelpContents.Text = "&Help"
        '
        'toolStripSeparator5
        '
        Me.toolStripSeparator5.Name = "toolStripSeparator5"
        Me.toolStripSeparator5.Size = New System.Drawing.Size(205, 6)
        '
        'MenuItemHelpAbout
        '
        Me.MenuItemHelpAbout.Name = "MenuItemHelpAbout"
        Me.MenuItemHelpAbout.Size = New System.Drawing.Size(204, 22)
        Me.MenuItemHelpAbout.Text = "&About ValriVo"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemFile, Me.MenuItemEdit, Me.MenuItemOptions, Me.MenuItemHelp})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.MenuStrip1.Size = New System.Drawing.Size(624, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'MenuItemOptions
        '
        Me.MenuItemOptions.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemInterfaceLanguage})
        Me.MenuItemOptions.Name = "MenuItemOptions"
        Me.MenuItemOptions.Size = New System.Drawing.Size(61, 20)
        Me.MenuItemOptions.Text = "&Options"
        '
        'MenuItemInterfaceLanguage
        '
        Me.MenuItemInterfaceLanguage.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemLanguageEnglish, Me.MenuItemLanguageFrench, Me.MenuItemLanguageItalian, Me.MenuItemLanguageRussian})
        Me.MenuItemInterfaceLanguage.Name = "MenuItemInterfaceLanguage"
        Me.MenuItemInterfaceLanguage.Size = New System.Drawing.Size(175, 22)
        Me.MenuItemInterfaceLanguage.Text = "Interface Language"
        '
        'MenuItemLanguageEnglish
        '
        Me.MenuItemLanguageEnglish.Name = "MenuItemLanguageEnglish"
        Me.MenuItemLanguageEnglish.Size = New System.Drawing.Size(114, 22)
        Me.MenuItemLanguageEnglish.Text = "English"
        '
        'MenuItemLanguageFrench
        '
        Me.MenuItemLanguageFrench.Name = "MenuItemLanguageFrench"
        Me.MenuItemLanguageFrench.Size = New System.Drawing.Size(114, 22)
        Me.MenuItemLanguageFrench.Text = "French"
        '
        'MenuItemLanguageItalian
        '
        Me.MenuItemLanguageItalian.Name = "MenuItemLanguageItalian"
        Me.MenuItemLanguageItalian.Size = New System.Drawing.Size(114, 22)
        Me.MenuItemLanguageItalian.Text = "Italian"
        '
        'MenuItemLanguageRussian
        '
        Me.MenuItemLanguageRussian.Name = "MenuItemLanguageRussian"
        Me.MenuItemLanguageRussian.Size = New System.Drawing.Size(114, 22)
        Me.MenuItemLanguageRussian.Text = "Russian"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.DefaultExt = "config"
        Me.OpenFileDialog1.Filter = "Configuration files|*.config"
        Me.OpenFileDialog1.Multiselect = True
        Me.OpenFileDialog1.SupportMultiDottedExtensions = True
        '
        'ColumnName
        '
        Me.ColumnName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ColumnName.DataPropertyName = "Name"
        Me.ColumnName.Frozen = True
        Me.ColumnName.HeaderText = "Name"
        Me.ColumnName.Name = "ColumnName"
        Me.ColumnName.Width = 60
        '
        'ColumnRefreshInterval
        '
        Me.ColumnRefreshInterval.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ColumnRefreshInterval.DataPropertyName = "RefreshInterval"
        Me.ColumnRefreshInterval.HeaderText = "Refresh Interval"
        Me.ColumnRefreshInterval.MaxInputLength = 8
        Me.ColumnRefreshInterval.Name = "ColumnRefreshInterval"
        Me.ColumnRefreshInterval.Width = 107
        '
        'ColumnNextRequestDelay
        '
        Me.ColumnNextRequestDelay.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ColumnNextRequestDelay.DataPropertyName = "NextRequestDelay"
        Me.ColumnNextRequestDelay.HeaderText = "Next Request Delay, ms"
        Me.ColumnNextRequestDelay.MaxInputLength = 5
        Me.ColumnNextRequestDelay.Name = "ColumnNextRequestDelay"
        Me.ColumnNextRequestDelay.Width = 146
        '
        'ColumnDataStartTime
        '
        Me.ColumnDataStartTime.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ColumnDataStartTime.DataPropertyName = "DataStartTime"
        Me.ColumnDataStartTime.HeaderText = "Data Start Time"
        Me.ColumnDataStartTime.MaxInputLength = 15
        Me.ColumnDataStartTime.Name = "ColumnDataStartTime"
        Me.ColumnDataStartTime.Width = 106
        '
        'ColumnDataEndTime
        '
        Me.ColumnDataEndTime.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ColumnDataEndTime.DataPropertyName = "DataEndTime"
        Me.ColumnDataEndTime.HeaderText = "Data End Time"
        Me.ColumnDataEndTime.MaxInputLength = 15
        Me.ColumnDataEndTime.Name = "ColumnDataEndTime"
        Me.ColumnDataEndTime.Width = 103
        '
        'ColumnLoadEndTime
        '
        Me.ColumnLoadEndTime.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ColumnLoadEndTime.DataPropertyName = "LoadEndTime"
        Me.ColumnLoadEndTime.HeaderText = "Load End Time"
        Me.ColumnLoadEndTime.MaxInputLength = 15
        Me.ColumnLoadEndTime.Name = "ColumnLoadEndTime"
        Me.ColumnLoadEndTime.Width = 104
        '
        'ColumnLoadOnSaturday
        '
        Me.ColumnLoadOnSaturday.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ColumnLoadOnSaturday.DataPropertyName = "LoadOnSaturday"
        Me.ColumnLoadOnSaturday.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ColumnLoadOnSaturday.HeaderText = "Load On Saturday"
        Me.ColumnLoadOnSaturday.Name = "ColumnLoadOnSaturday"
        Me.ColumnLoadOnSaturday.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ColumnLoadOnSaturday.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.ColumnLoadOnSaturday.Width = 118
        '
        'ColumnLoadOnSunday
        '
        Me.ColumnLoadOnSunday.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ColumnLoadOnSunday.DataPropertyName = "LoadOnSunday"
        Me.ColumnLoadOnSunday.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ColumnLoadOnSunday.HeaderText = "Load On Sunday"
        Me.ColumnLoadOnSunday.Name = "ColumnLoadOnSunday"
        Me.ColumnLoadOnSunday.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ColumnLoadOnSunday.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.ColumnLoadOnSunday.Width = 112
        '
        'ColumnAuthProvider
        '
        Me.ColumnAuthProvider.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ColumnAuthProvider.DataPropertyName = "AuthProvider"
        Me.ColumnAuthProvider.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ColumnAuthProvider.HeaderText = "Auth Provider"
        Me.ColumnAuthProvider.Items.AddRange(New Object() {"", "Yahoo"})
        Me.ColumnAuthProvider.Name = "ColumnAuthProvider"
        Me.ColumnAuthProvider.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ColumnAuthProvider.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.ColumnAuthProvider.Width = 96
        '
        'FormManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(624, 442)
        Me.Controls.Add(Me.PanelTopLine)
        Me.Controls.Add(Me.TableConnections)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "FormManager"
        Me.Text = "RealTimeToExcel ValriVo"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        CType(Me.TableConnections, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents TableConnections As System.Windows.Forms.DataGridView
    Friend WithEvents ButtonFileOpen As System.Windows.Forms.ToolStripButton
    Friend WithEvents ButtonFileSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ButtonEditCut As System.Windows.Forms.ToolStripButton
    Friend WithEvents ButtonEditCopy As System.Windows.Forms.ToolStripButton
    Friend WithEvents ButtonEditPaste As System.Windows.Forms.ToolStripButton
    Friend WithEvents PanelTopLine As System.Windows.Forms.Panel
    Friend WithEvents MenuItemFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemFileOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemFileReopen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuItemFileSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuItemFileExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemEditCut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemEditCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemEditPaste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuItemSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemHelpContents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuItemHelpAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MenuItemFileClose As ToolStripMenuItem
    Friend WithEvents MenuItemOptions As ToolStripMenuItem
    Friend WithEvents MenuItemInterfaceLanguage As ToolStripMenuItem
    Friend WithEvents MenuItemLanguageEnglish As ToolStripMenuItem
    Friend WithEvents MenuItemLanguageFrench As ToolStripMenuItem
    Friend WithEvents MenuItemLanguageItalian As ToolStripMenuItem
    Friend WithEvents MenuItemLanguageRussian As ToolStripMenuItem
    Friend WithEvents ColumnName As DataGridViewTextBoxColumn
    Friend WithEvents ColumnRefreshInterval As DataGridViewTextBoxColumn
    Friend WithEvents ColumnNextRequestDelay As DataGridViewTextBoxColumn
    Friend WithEvents ColumnDataStartTime As DataGridViewTextBoxColumn
    Friend WithEvents ColumnDataEndTime As DataGridViewTextBoxColumn
    Friend WithEvents ColumnLoadEndTime As DataGridViewTextBoxColumn
    Friend WithEvents ColumnLoadOnSaturday As DataGridViewComboBoxColumn
    Friend WithEvents ColumnLoadOnSunday As DataGridViewComboBoxColumn
    Friend WithEvents ColumnAuthProvider As DataGridViewComboBoxColumn
End Class
