<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormatNumberScreen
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TestWert = New System.Windows.Forms.TextBox()
        Me.FormatString = New System.Windows.Forms.TextBox()
        Me.PreviewWert = New System.Windows.Forms.Label()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.Accept_Btn = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 11)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "TestWert"
        '
        'TestWert
        '
        Me.TestWert.Location = New System.Drawing.Point(84, 9)
        Me.TestWert.Name = "TestWert"
        Me.TestWert.Size = New System.Drawing.Size(365, 20)
        Me.TestWert.TabIndex = 1
        '
        'FormatString
        '
        Me.FormatString.Location = New System.Drawing.Point(84, 49)
        Me.FormatString.Name = "FormatString"
        Me.FormatString.Size = New System.Drawing.Size(364, 20)
        Me.FormatString.TabIndex = 2
        '
        'PreviewWert
        '
        Me.PreviewWert.AutoSize = True
        Me.PreviewWert.Location = New System.Drawing.Point(81, 90)
        Me.PreviewWert.Name = "PreviewWert"
        Me.PreviewWert.Size = New System.Drawing.Size(35, 13)
        Me.PreviewWert.TabIndex = 3
        Me.PreviewWert.Text = "XXXX"
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Location = New System.Drawing.Point(6, 117)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.Size = New System.Drawing.Size(442, 116)
        Me.RichTextBox1.TabIndex = 4
        Me.RichTextBox1.Text = "Hier kann die Hilfe stehen" & Global.Microsoft.VisualBasic.ChrW(10) & "Wenn # dann ist dies eine beliebige Zeuile" & Global.Microsoft.VisualBasic.ChrW(10) & "Wenn 00 dan wird" & _
            " hier das Zeichen respektive eine führwende Null stehen usw." & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'Accept_Btn
        '
        Me.Accept_Btn.Location = New System.Drawing.Point(366, 246)
        Me.Accept_Btn.Name = "Accept_Btn"
        Me.Accept_Btn.Size = New System.Drawing.Size(81, 24)
        Me.Accept_Btn.TabIndex = 5
        Me.Accept_Btn.Text = "O.K."
        Me.Accept_Btn.UseVisualStyleBackColor = True
        '
        'FormatNumberScreen
        '
        Me.AcceptButton = Me.Accept_Btn
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(457, 280)
        Me.Controls.Add(Me.Accept_Btn)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.PreviewWert)
        Me.Controls.Add(Me.FormatString)
        Me.Controls.Add(Me.TestWert)
        Me.Controls.Add(Me.Label1)
        Me.Name = "FormatNumberScreen"
        Me.Text = "FormatNumberScreen"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TestWert As System.Windows.Forms.TextBox
    Friend WithEvents FormatString As System.Windows.Forms.TextBox
    Friend WithEvents PreviewWert As System.Windows.Forms.Label
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents Accept_Btn As System.Windows.Forms.Button
End Class
