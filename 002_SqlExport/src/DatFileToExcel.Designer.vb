<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DatFileToExcel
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
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.DatEntryList = New System.Windows.Forms.ListBox()
        Me.LoadDat_Btn = New System.Windows.Forms.Button()
        Me.Excel_Btn = New System.Windows.Forms.Button()
        Me.ColumnCounter = New System.Windows.Forms.NumericUpDown()
        Me.DataGrid = New System.Windows.Forms.DataGridView()
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.ColumnCounter, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGrid, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.SplitContainer1.Panel1.Controls.Add(Me.LoadDat_Btn)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Excel_Btn)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ColumnCounter)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.DataGrid)
        Me.SplitContainer1.Size = New System.Drawing.Size(544, 301)
        Me.SplitContainer1.SplitterDistance = 101
        Me.SplitContainer1.TabIndex = 0
        '
        'DatEntryList
        '
        Me.DatEntryList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DatEntryList.FormattingEnabled = True
        Me.DatEntryList.Location = New System.Drawing.Point(0, 20)
        Me.DatEntryList.Name = "DatEntryList"
        Me.DatEntryList.Size = New System.Drawing.Size(101, 241)
        Me.DatEntryList.TabIndex = 6
        '
        'LoadDat_Btn
        '
        Me.LoadDat_Btn.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.LoadDat_Btn.Location = New System.Drawing.Point(0, 261)
        Me.LoadDat_Btn.Name = "LoadDat_Btn"
        Me.LoadDat_Btn.Size = New System.Drawing.Size(101, 20)
        Me.LoadDat_Btn.TabIndex = 5
        Me.LoadDat_Btn.Text = "LoadDat"
        Me.LoadDat_Btn.UseVisualStyleBackColor = True
        '
        'Excel_Btn
        '
        Me.Excel_Btn.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Excel_Btn.Location = New System.Drawing.Point(0, 281)
        Me.Excel_Btn.Name = "Excel_Btn"
        Me.Excel_Btn.Size = New System.Drawing.Size(101, 20)
        Me.Excel_Btn.TabIndex = 4
        Me.Excel_Btn.Text = "Excel"
        Me.Excel_Btn.UseVisualStyleBackColor = True
        '
        'ColumnCounter
        '
        Me.ColumnCounter.Dock = System.Windows.Forms.DockStyle.Top
        Me.ColumnCounter.Location = New System.Drawing.Point(0, 0)
        Me.ColumnCounter.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.ColumnCounter.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.ColumnCounter.Name = "ColumnCounter"
        Me.ColumnCounter.Size = New System.Drawing.Size(101, 20)
        Me.ColumnCounter.TabIndex = 2
        Me.ColumnCounter.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'DataGrid
        '
        Me.DataGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGrid.Location = New System.Drawing.Point(0, 0)
        Me.DataGrid.Name = "DataGrid"
        Me.DataGrid.Size = New System.Drawing.Size(439, 301)
        Me.DataGrid.TabIndex = 1
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.FileName = "OpenFileDialog"
        '
        'DatFileToExcel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(544, 301)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "DatFileToExcel"
        Me.Text = "DatFileToExcel"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.ColumnCounter, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents ColumnCounter As System.Windows.Forms.NumericUpDown
    Friend WithEvents Excel_Btn As System.Windows.Forms.Button
    Friend WithEvents LoadDat_Btn As System.Windows.Forms.Button
    Friend WithEvents DatEntryList As System.Windows.Forms.ListBox
    Friend WithEvents DataGrid As System.Windows.Forms.DataGridView
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents FolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
End Class
