<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainWindow
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainWindow))
        Me.LogWindow = New System.Windows.Forms.RichTextBox()
        Me.SelectPath = New System.Windows.Forms.Button()
        Me.Go = New System.Windows.Forms.Button()
        Me.DatePickerFrom = New System.Windows.Forms.DateTimePicker()
        Me.DatePickerTo = New System.Windows.Forms.DateTimePicker()
        Me.AutostartTimer = New System.Windows.Forms.Timer(Me.components)
        Me.AllPanel = New System.Windows.Forms.Panel()
        Me.LogPanel = New System.Windows.Forms.Panel()
        Me.BottomPanel = New System.Windows.Forms.Panel()
        Me.PathPanel = New System.Windows.Forms.Panel()
        Me.KeepColumn = New System.Windows.Forms.CheckBox()
        Me.ArchivesOnly = New System.Windows.Forms.CheckBox()
        Me.GoPanel = New System.Windows.Forms.Panel()
        Me.DatePanel = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.MandantPanel = New System.Windows.Forms.Panel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.OutletField = New System.Windows.Forms.NumericUpDown()
        Me.MandantField = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.MenueZeile = New System.Windows.Forms.MenuStrip()
        Me.DateiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DatFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PricesToExcelToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DatFileFromGridToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ModusToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SQLServerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GDPDUToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenFileDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.AllPanel.SuspendLayout()
        Me.LogPanel.SuspendLayout()
        Me.BottomPanel.SuspendLayout()
        Me.PathPanel.SuspendLayout()
        Me.GoPanel.SuspendLayout()
        Me.DatePanel.SuspendLayout()
        Me.MandantPanel.SuspendLayout()
        CType(Me.OutletField, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MandantField, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenueZeile.SuspendLayout()
        Me.SuspendLayout()
        '
        'LogWindow
        '
        Me.LogWindow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LogWindow.Location = New System.Drawing.Point(0, 0)
        Me.LogWindow.Name = "LogWindow"
        Me.LogWindow.Size = New System.Drawing.Size(784, 181)
        Me.LogWindow.TabIndex = 0
        Me.LogWindow.Text = ""
        '
        'SelectPath
        '
        Me.SelectPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SelectPath.Location = New System.Drawing.Point(6, 27)
        Me.SelectPath.Name = "SelectPath"
        Me.SelectPath.Size = New System.Drawing.Size(313, 24)
        Me.SelectPath.TabIndex = 5
        Me.SelectPath.Text = "."
        Me.SelectPath.UseVisualStyleBackColor = True
        '
        'Go
        '
        Me.Go.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Go.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Go.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.Go.Location = New System.Drawing.Point(0, 0)
        Me.Go.Name = "Go"
        Me.Go.Size = New System.Drawing.Size(76, 57)
        Me.Go.TabIndex = 0
        Me.Go.Text = "Start"
        Me.Go.UseVisualStyleBackColor = True
        '
        'DatePickerFrom
        '
        Me.DatePickerFrom.Location = New System.Drawing.Point(72, 3)
        Me.DatePickerFrom.Name = "DatePickerFrom"
        Me.DatePickerFrom.Size = New System.Drawing.Size(200, 20)
        Me.DatePickerFrom.TabIndex = 1
        '
        'DatePickerTo
        '
        Me.DatePickerTo.Location = New System.Drawing.Point(72, 29)
        Me.DatePickerTo.Name = "DatePickerTo"
        Me.DatePickerTo.Size = New System.Drawing.Size(200, 20)
        Me.DatePickerTo.TabIndex = 2
        '
        'AutostartTimer
        '
        Me.AutostartTimer.Interval = 1000
        '
        'AllPanel
        '
        Me.AllPanel.AutoSize = True
        Me.AllPanel.Controls.Add(Me.LogPanel)
        Me.AllPanel.Controls.Add(Me.BottomPanel)
        Me.AllPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AllPanel.Location = New System.Drawing.Point(0, 24)
        Me.AllPanel.Name = "AllPanel"
        Me.AllPanel.Size = New System.Drawing.Size(784, 238)
        Me.AllPanel.TabIndex = 6
        '
        'LogPanel
        '
        Me.LogPanel.Controls.Add(Me.LogWindow)
        Me.LogPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LogPanel.Location = New System.Drawing.Point(0, 0)
        Me.LogPanel.Name = "LogPanel"
        Me.LogPanel.Size = New System.Drawing.Size(784, 181)
        Me.LogPanel.TabIndex = 7
        '
        'BottomPanel
        '
        Me.BottomPanel.Controls.Add(Me.PathPanel)
        Me.BottomPanel.Controls.Add(Me.GoPanel)
        Me.BottomPanel.Controls.Add(Me.DatePanel)
        Me.BottomPanel.Controls.Add(Me.MandantPanel)
        Me.BottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.BottomPanel.Location = New System.Drawing.Point(0, 181)
        Me.BottomPanel.MinimumSize = New System.Drawing.Size(0, 49)
        Me.BottomPanel.Name = "BottomPanel"
        Me.BottomPanel.Size = New System.Drawing.Size(784, 57)
        Me.BottomPanel.TabIndex = 6
        '
        'PathPanel
        '
        Me.PathPanel.Controls.Add(Me.KeepColumn)
        Me.PathPanel.Controls.Add(Me.SelectPath)
        Me.PathPanel.Controls.Add(Me.ArchivesOnly)
        Me.PathPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PathPanel.Location = New System.Drawing.Point(383, 0)
        Me.PathPanel.Name = "PathPanel"
        Me.PathPanel.Size = New System.Drawing.Size(325, 57)
        Me.PathPanel.TabIndex = 7
        '
        'KeepColumn
        '
        Me.KeepColumn.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.KeepColumn.AutoSize = True
        Me.KeepColumn.Location = New System.Drawing.Point(131, 3)
        Me.KeepColumn.Name = "KeepColumn"
        Me.KeepColumn.Size = New System.Drawing.Size(191, 17)
        Me.KeepColumn.TabIndex = 6
        Me.KeepColumn.Text = "Keine neuen Felder in DB einfügen"
        Me.KeepColumn.UseVisualStyleBackColor = True
        '
        'ArchivesOnly
        '
        Me.ArchivesOnly.AutoSize = True
        Me.ArchivesOnly.Location = New System.Drawing.Point(3, 4)
        Me.ArchivesOnly.Name = "ArchivesOnly"
        Me.ArchivesOnly.Size = New System.Drawing.Size(131, 17)
        Me.ArchivesOnly.TabIndex = 4
        Me.ArchivesOnly.Text = "Aktuelle Tagesschicht"
        Me.ArchivesOnly.UseVisualStyleBackColor = True
        '
        'GoPanel
        '
        Me.GoPanel.Controls.Add(Me.Go)
        Me.GoPanel.Dock = System.Windows.Forms.DockStyle.Right
        Me.GoPanel.Location = New System.Drawing.Point(708, 0)
        Me.GoPanel.Name = "GoPanel"
        Me.GoPanel.Size = New System.Drawing.Size(76, 57)
        Me.GoPanel.TabIndex = 1
        '
        'DatePanel
        '
        Me.DatePanel.AutoSize = True
        Me.DatePanel.Controls.Add(Me.Label2)
        Me.DatePanel.Controls.Add(Me.DatePickerFrom)
        Me.DatePanel.Controls.Add(Me.Label1)
        Me.DatePanel.Controls.Add(Me.DatePickerTo)
        Me.DatePanel.Dock = System.Windows.Forms.DockStyle.Left
        Me.DatePanel.Location = New System.Drawing.Point(108, 0)
        Me.DatePanel.Name = "DatePanel"
        Me.DatePanel.Size = New System.Drawing.Size(275, 57)
        Me.DatePanel.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 33)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "End-Datum"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 7)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(63, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Start-Datum"
        '
        'MandantPanel
        '
        Me.MandantPanel.AutoSize = True
        Me.MandantPanel.Controls.Add(Me.Label4)
        Me.MandantPanel.Controls.Add(Me.OutletField)
        Me.MandantPanel.Controls.Add(Me.MandantField)
        Me.MandantPanel.Controls.Add(Me.Label3)
        Me.MandantPanel.Dock = System.Windows.Forms.DockStyle.Left
        Me.MandantPanel.Location = New System.Drawing.Point(0, 0)
        Me.MandantPanel.Name = "MandantPanel"
        Me.MandantPanel.Size = New System.Drawing.Size(108, 57)
        Me.MandantPanel.TabIndex = 6
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(14, 33)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(35, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Outlet"
        '
        'OutletField
        '
        Me.OutletField.Location = New System.Drawing.Point(58, 31)
        Me.OutletField.Maximum = New Decimal(New Integer() {999999, 0, 0, 0})
        Me.OutletField.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.OutletField.Name = "OutletField"
        Me.OutletField.Size = New System.Drawing.Size(47, 20)
        Me.OutletField.TabIndex = 1
        Me.OutletField.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'MandantField
        '
        Me.MandantField.Location = New System.Drawing.Point(58, 5)
        Me.MandantField.Maximum = New Decimal(New Integer() {999999, 0, 0, 0})
        Me.MandantField.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.MandantField.Name = "MandantField"
        Me.MandantField.Size = New System.Drawing.Size(47, 20)
        Me.MandantField.TabIndex = 1
        Me.MandantField.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 7)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(49, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Mandant"
        '
        'MenueZeile
        '
        Me.MenueZeile.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DateiToolStripMenuItem, Me.ModusToolStripMenuItem})
        Me.MenueZeile.Location = New System.Drawing.Point(0, 0)
        Me.MenueZeile.Name = "MenueZeile"
        Me.MenueZeile.Size = New System.Drawing.Size(784, 24)
        Me.MenueZeile.TabIndex = 7
        Me.MenueZeile.Text = "MenuStrip1"
        '
        'DateiToolStripMenuItem
        '
        Me.DateiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExportToolStripMenuItem, Me.ImportToolStripMenuItem})
        Me.DateiToolStripMenuItem.Name = "DateiToolStripMenuItem"
        Me.DateiToolStripMenuItem.Size = New System.Drawing.Size(46, 20)
        Me.DateiToolStripMenuItem.Text = "Datei"
        '
        'ExportToolStripMenuItem
        '
        Me.ExportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DatFileToolStripMenuItem, Me.PricesToExcelToolStripMenuItem})
        Me.ExportToolStripMenuItem.Name = "ExportToolStripMenuItem"
        Me.ExportToolStripMenuItem.Size = New System.Drawing.Size(110, 22)
        Me.ExportToolStripMenuItem.Text = "Export"
        '
        'DatFileToolStripMenuItem
        '
        Me.DatFileToolStripMenuItem.Name = "DatFileToolStripMenuItem"
        Me.DatFileToolStripMenuItem.Size = New System.Drawing.Size(173, 22)
        Me.DatFileToolStripMenuItem.Text = "Dat-File nach Excel"
        '
        'PricesToExcelToolStripMenuItem
        '
        Me.PricesToExcelToolStripMenuItem.Name = "PricesToExcelToolStripMenuItem"
        Me.PricesToExcelToolStripMenuItem.Size = New System.Drawing.Size(173, 22)
        Me.PricesToExcelToolStripMenuItem.Text = "Preise nach Excel"
        '
        'ImportToolStripMenuItem
        '
        Me.ImportToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DatFileFromGridToolStripMenuItem, Me.TestToolStripMenuItem})
        Me.ImportToolStripMenuItem.Name = "ImportToolStripMenuItem"
        Me.ImportToolStripMenuItem.Size = New System.Drawing.Size(110, 22)
        Me.ImportToolStripMenuItem.Text = "Import"
        '
        'DatFileFromGridToolStripMenuItem
        '
        Me.DatFileFromGridToolStripMenuItem.Name = "DatFileFromGridToolStripMenuItem"
        Me.DatFileFromGridToolStripMenuItem.Size = New System.Drawing.Size(228, 22)
        Me.DatFileFromGridToolStripMenuItem.Text = "Stammdatei aus Excel"
        '
        'TestToolStripMenuItem
        '
        Me.TestToolStripMenuItem.Name = "TestToolStripMenuItem"
        Me.TestToolStripMenuItem.Size = New System.Drawing.Size(228, 22)
        Me.TestToolStripMenuItem.Text = "Zahlenformatierungen testen"
        '
        'ModusToolStripMenuItem
        '
        Me.ModusToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SQLServerToolStripMenuItem, Me.GDPDUToolStripMenuItem})
        Me.ModusToolStripMenuItem.Name = "ModusToolStripMenuItem"
        Me.ModusToolStripMenuItem.Size = New System.Drawing.Size(56, 20)
        Me.ModusToolStripMenuItem.Text = "Modus"
        '
        'SQLServerToolStripMenuItem
        '
        Me.SQLServerToolStripMenuItem.Name = "SQLServerToolStripMenuItem"
        Me.SQLServerToolStripMenuItem.Size = New System.Drawing.Size(132, 22)
        Me.SQLServerToolStripMenuItem.Text = "SQL-Server"
        '
        'GDPDUToolStripMenuItem
        '
        Me.GDPDUToolStripMenuItem.Name = "GDPDUToolStripMenuItem"
        Me.GDPDUToolStripMenuItem.Size = New System.Drawing.Size(132, 22)
        Me.GDPDUToolStripMenuItem.Text = "GDPDU"
        '
        'MainWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 262)
        Me.Controls.Add(Me.AllPanel)
        Me.Controls.Add(Me.MenueZeile)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenueZeile
        Me.MinimumSize = New System.Drawing.Size(800, 200)
        Me.Name = "MainWindow"
        Me.Text = "SQL Export / Gdpdu"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.AllPanel.ResumeLayout(False)
        Me.LogPanel.ResumeLayout(False)
        Me.BottomPanel.ResumeLayout(False)
        Me.BottomPanel.PerformLayout()
        Me.PathPanel.ResumeLayout(False)
        Me.PathPanel.PerformLayout()
        Me.GoPanel.ResumeLayout(False)
        Me.DatePanel.ResumeLayout(False)
        Me.DatePanel.PerformLayout()
        Me.MandantPanel.ResumeLayout(False)
        Me.MandantPanel.PerformLayout()
        CType(Me.OutletField, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MandantField, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenueZeile.ResumeLayout(False)
        Me.MenueZeile.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LogWindow As System.Windows.Forms.RichTextBox
    Friend WithEvents Go As System.Windows.Forms.Button
    Friend WithEvents DatePickerFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents DatePickerTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents SelectPath As System.Windows.Forms.Button
    Friend WithEvents AutostartTimer As System.Windows.Forms.Timer
    Friend WithEvents AllPanel As System.Windows.Forms.Panel
    Friend WithEvents DatePanel As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents BottomPanel As System.Windows.Forms.Panel
    Friend WithEvents GoPanel As System.Windows.Forms.Panel
    Friend WithEvents LogPanel As System.Windows.Forms.Panel
    Friend WithEvents ArchivesOnly As System.Windows.Forms.CheckBox
    Friend WithEvents MandantPanel As System.Windows.Forms.Panel
    Friend WithEvents MandantField As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents OutletField As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents PathPanel As System.Windows.Forms.Panel
    Friend WithEvents MenueZeile As System.Windows.Forms.MenuStrip
    Friend WithEvents DateiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DatFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents DatFileFromGridToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PricesToExcelToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents KeepColumn As System.Windows.Forms.CheckBox
    Friend WithEvents ModusToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SQLServerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GDPDUToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
End Class
