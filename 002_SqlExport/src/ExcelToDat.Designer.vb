<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExcelToDat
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
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.DatEntryList = New System.Windows.Forms.ListBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.SaveNewDat_Btn = New System.Windows.Forms.Button
        Me.ReadExcel_Btn = New System.Windows.Forms.Button
        Me.ColumnCounter = New System.Windows.Forms.NumericUpDown
        Me.RowCounter = New System.Windows.Forms.NumericUpDown
        Me.DataGrid = New System.Windows.Forms.DataGridView
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog
        Me.MyContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SelectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SelectOneRowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SelectOneColumneToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SelectWholeRowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SelectWholeColumneToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DeselectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DeselectAllCellsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DeleteRowsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DeleteSelectedRowsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DeleteSelectedColumnsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DeleteAllRowsWithEmptyOrNonNumericIDFieldToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FillCellsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FillCellsWithValueToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ManipulateCellsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ConvertToNumber_Mnu = New System.Windows.Forms.ToolStripMenuItem
        Me.RemoveSubstringToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ReplaceStringToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.ColumnCounter, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RowCounter, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MyContextMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.DatEntryList)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Panel1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.DataGrid)
        Me.SplitContainer1.Size = New System.Drawing.Size(624, 339)
        Me.SplitContainer1.SplitterDistance = 123
        Me.SplitContainer1.TabIndex = 0
        '
        'DatEntryList
        '
        Me.DatEntryList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DatEntryList.FormattingEnabled = True
        Me.DatEntryList.Location = New System.Drawing.Point(0, 79)
        Me.DatEntryList.Name = "DatEntryList"
        Me.DatEntryList.Size = New System.Drawing.Size(123, 260)
        Me.DatEntryList.TabIndex = 7
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.SaveNewDat_Btn)
        Me.Panel1.Controls.Add(Me.ReadExcel_Btn)
        Me.Panel1.Controls.Add(Me.ColumnCounter)
        Me.Panel1.Controls.Add(Me.RowCounter)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(123, 79)
        Me.Panel1.TabIndex = 2
        '
        'SaveNewDat_Btn
        '
        Me.SaveNewDat_Btn.Location = New System.Drawing.Point(7, 53)
        Me.SaveNewDat_Btn.Name = "SaveNewDat_Btn"
        Me.SaveNewDat_Btn.Size = New System.Drawing.Size(113, 20)
        Me.SaveNewDat_Btn.TabIndex = 3
        Me.SaveNewDat_Btn.Text = "Save New DatFile"
        Me.SaveNewDat_Btn.UseVisualStyleBackColor = True
        '
        'ReadExcel_Btn
        '
        Me.ReadExcel_Btn.Location = New System.Drawing.Point(7, 28)
        Me.ReadExcel_Btn.Name = "ReadExcel_Btn"
        Me.ReadExcel_Btn.Size = New System.Drawing.Size(113, 20)
        Me.ReadExcel_Btn.TabIndex = 2
        Me.ReadExcel_Btn.Text = "ReadExcel"
        Me.ReadExcel_Btn.UseVisualStyleBackColor = True
        '
        'ColumnCounter
        '
        Me.ColumnCounter.Location = New System.Drawing.Point(71, 3)
        Me.ColumnCounter.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.ColumnCounter.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.ColumnCounter.Name = "ColumnCounter"
        Me.ColumnCounter.Size = New System.Drawing.Size(50, 20)
        Me.ColumnCounter.TabIndex = 1
        Me.ColumnCounter.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'RowCounter
        '
        Me.RowCounter.Location = New System.Drawing.Point(3, 3)
        Me.RowCounter.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.RowCounter.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.RowCounter.Name = "RowCounter"
        Me.RowCounter.Size = New System.Drawing.Size(50, 20)
        Me.RowCounter.TabIndex = 0
        Me.RowCounter.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'DataGrid
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGrid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.DataGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGrid.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.DataGrid.Location = New System.Drawing.Point(0, 0)
        Me.DataGrid.Name = "DataGrid"
        Me.DataGrid.Size = New System.Drawing.Size(497, 339)
        Me.DataGrid.TabIndex = 2
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.FileName = "OpenFileDialog"
        '
        'MyContextMenu
        '
        Me.MyContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SelectToolStripMenuItem, Me.DeselectToolStripMenuItem, Me.DeleteRowsToolStripMenuItem, Me.FillCellsToolStripMenuItem, Me.ManipulateCellsToolStripMenuItem})
        Me.MyContextMenu.Name = "MyContextMenu"
        Me.MyContextMenu.Size = New System.Drawing.Size(163, 136)
        '
        'SelectToolStripMenuItem
        '
        Me.SelectToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SelectOneRowToolStripMenuItem, Me.SelectOneColumneToolStripMenuItem, Me.SelectWholeRowToolStripMenuItem, Me.SelectWholeColumneToolStripMenuItem})
        Me.SelectToolStripMenuItem.Name = "SelectToolStripMenuItem"
        Me.SelectToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.SelectToolStripMenuItem.Text = "Select"
        '
        'SelectOneRowToolStripMenuItem
        '
        Me.SelectOneRowToolStripMenuItem.Name = "SelectOneRowToolStripMenuItem"
        Me.SelectOneRowToolStripMenuItem.Size = New System.Drawing.Size(192, 22)
        Me.SelectOneRowToolStripMenuItem.Text = "Select One Row"
        '
        'SelectOneColumneToolStripMenuItem
        '
        Me.SelectOneColumneToolStripMenuItem.Name = "SelectOneColumneToolStripMenuItem"
        Me.SelectOneColumneToolStripMenuItem.Size = New System.Drawing.Size(192, 22)
        Me.SelectOneColumneToolStripMenuItem.Text = "Select One Columne"
        '
        'SelectWholeRowToolStripMenuItem
        '
        Me.SelectWholeRowToolStripMenuItem.Name = "SelectWholeRowToolStripMenuItem"
        Me.SelectWholeRowToolStripMenuItem.Size = New System.Drawing.Size(192, 22)
        Me.SelectWholeRowToolStripMenuItem.Text = "Select whole Row"
        '
        'SelectWholeColumneToolStripMenuItem
        '
        Me.SelectWholeColumneToolStripMenuItem.Name = "SelectWholeColumneToolStripMenuItem"
        Me.SelectWholeColumneToolStripMenuItem.Size = New System.Drawing.Size(192, 22)
        Me.SelectWholeColumneToolStripMenuItem.Text = "Select whole Columne"
        '
        'DeselectToolStripMenuItem
        '
        Me.DeselectToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DeselectAllCellsToolStripMenuItem})
        Me.DeselectToolStripMenuItem.Name = "DeselectToolStripMenuItem"
        Me.DeselectToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.DeselectToolStripMenuItem.Text = "Deselect"
        '
        'DeselectAllCellsToolStripMenuItem
        '
        Me.DeselectAllCellsToolStripMenuItem.Name = "DeselectAllCellsToolStripMenuItem"
        Me.DeselectAllCellsToolStripMenuItem.Size = New System.Drawing.Size(163, 22)
        Me.DeselectAllCellsToolStripMenuItem.Text = "Deselect All Cells"
        '
        'DeleteRowsToolStripMenuItem
        '
        Me.DeleteRowsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DeleteSelectedRowsToolStripMenuItem, Me.DeleteSelectedColumnsToolStripMenuItem, Me.DeleteAllRowsWithEmptyOrNonNumericIDFieldToolStripMenuItem})
        Me.DeleteRowsToolStripMenuItem.Name = "DeleteRowsToolStripMenuItem"
        Me.DeleteRowsToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.DeleteRowsToolStripMenuItem.Text = "Delete"
        '
        'DeleteSelectedRowsToolStripMenuItem
        '
        Me.DeleteSelectedRowsToolStripMenuItem.Name = "DeleteSelectedRowsToolStripMenuItem"
        Me.DeleteSelectedRowsToolStripMenuItem.Size = New System.Drawing.Size(347, 22)
        Me.DeleteSelectedRowsToolStripMenuItem.Text = "Delete Selected Rows"
        '
        'DeleteSelectedColumnsToolStripMenuItem
        '
        Me.DeleteSelectedColumnsToolStripMenuItem.Name = "DeleteSelectedColumnsToolStripMenuItem"
        Me.DeleteSelectedColumnsToolStripMenuItem.Size = New System.Drawing.Size(347, 22)
        Me.DeleteSelectedColumnsToolStripMenuItem.Text = "Delete Selected Columns"
        '
        'DeleteAllRowsWithEmptyOrNonNumericIDFieldToolStripMenuItem
        '
        Me.DeleteAllRowsWithEmptyOrNonNumericIDFieldToolStripMenuItem.Name = "DeleteAllRowsWithEmptyOrNonNumericIDFieldToolStripMenuItem"
        Me.DeleteAllRowsWithEmptyOrNonNumericIDFieldToolStripMenuItem.Size = New System.Drawing.Size(347, 22)
        Me.DeleteAllRowsWithEmptyOrNonNumericIDFieldToolStripMenuItem.Text = "Delete All Rows with empty or non numeric ID-Field"
        '
        'FillCellsToolStripMenuItem
        '
        Me.FillCellsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FillCellsWithValueToolStripMenuItem})
        Me.FillCellsToolStripMenuItem.Name = "FillCellsToolStripMenuItem"
        Me.FillCellsToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.FillCellsToolStripMenuItem.Text = "Fill Cells"
        '
        'FillCellsWithValueToolStripMenuItem
        '
        Me.FillCellsWithValueToolStripMenuItem.Name = "FillCellsWithValueToolStripMenuItem"
        Me.FillCellsWithValueToolStripMenuItem.Size = New System.Drawing.Size(175, 22)
        Me.FillCellsWithValueToolStripMenuItem.Text = "Fill Cells with Value"
        '
        'ManipulateCellsToolStripMenuItem
        '
        Me.ManipulateCellsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ConvertToNumber_Mnu, Me.RemoveSubstringToolStripMenuItem, Me.ReplaceStringToolStripMenuItem})
        Me.ManipulateCellsToolStripMenuItem.Name = "ManipulateCellsToolStripMenuItem"
        Me.ManipulateCellsToolStripMenuItem.Size = New System.Drawing.Size(162, 22)
        Me.ManipulateCellsToolStripMenuItem.Text = "Manipulate Cells"
        '
        'ConvertToNumber_Mnu
        '
        Me.ConvertToNumber_Mnu.Name = "ConvertToNumber_Mnu"
        Me.ConvertToNumber_Mnu.Size = New System.Drawing.Size(177, 22)
        Me.ConvertToNumber_Mnu.Text = "Convert to Number"
        '
        'RemoveSubstringToolStripMenuItem
        '
        Me.RemoveSubstringToolStripMenuItem.Name = "RemoveSubstringToolStripMenuItem"
        Me.RemoveSubstringToolStripMenuItem.Size = New System.Drawing.Size(177, 22)
        Me.RemoveSubstringToolStripMenuItem.Text = "Replace SubString"
        '
        'ReplaceStringToolStripMenuItem
        '
        Me.ReplaceStringToolStripMenuItem.Name = "ReplaceStringToolStripMenuItem"
        Me.ReplaceStringToolStripMenuItem.Size = New System.Drawing.Size(177, 22)
        Me.ReplaceStringToolStripMenuItem.Text = "Replace String"
        '
        'ExcelToDat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(624, 339)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "ExcelToDat"
        Me.Text = "ExcelToDat"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        CType(Me.ColumnCounter, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RowCounter, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MyContextMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents DataGrid As System.Windows.Forms.DataGridView
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents DatEntryList As System.Windows.Forms.ListBox
    Friend WithEvents ColumnCounter As System.Windows.Forms.NumericUpDown
    Friend WithEvents RowCounter As System.Windows.Forms.NumericUpDown
    Friend WithEvents ReadExcel_Btn As System.Windows.Forms.Button
    Friend WithEvents MyContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents SaveNewDat_Btn As System.Windows.Forms.Button
    Friend WithEvents SelectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeselectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteRowsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeselectAllCellsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FillCellsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ManipulateCellsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelectOneRowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelectOneColumneToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteSelectedRowsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteSelectedColumnsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteAllRowsWithEmptyOrNonNumericIDFieldToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FillCellsWithValueToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConvertToNumber_Mnu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RemoveSubstringToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReplaceStringToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelectWholeRowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelectWholeColumneToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
