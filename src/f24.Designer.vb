<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F24
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(F24))
        Me.Genera_Button = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.F24StatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.F24ProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.MonthCalendar1 = New System.Windows.Forms.MonthCalendar()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.CBI_radio_btn = New System.Windows.Forms.RadioButton()
        Me.AgenziaEntrate_radio_btn = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.f24directory = New System.Windows.Forms.TextBox()
        Me.Seleziona_Button = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.f24datapagamento = New System.Windows.Forms.TextBox()
        Me.Stampa_Button = New System.Windows.Forms.Button()
        Me.PrintDialog1 = New System.Windows.Forms.PrintDialog()
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.PrintPreviewDialog1 = New System.Windows.Forms.PrintPreviewDialog()
        Me.StatusStrip1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'Genera_Button
        '
        Me.Genera_Button.Location = New System.Drawing.Point(225, 18)
        Me.Genera_Button.Name = "Genera_Button"
        Me.Genera_Button.Size = New System.Drawing.Size(66, 51)
        Me.Genera_Button.TabIndex = 3
        Me.Genera_Button.Text = "Genera Files"
        Me.Genera_Button.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.F24StatusLabel1, Me.F24ProgressBar1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 232)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(714, 22)
        Me.StatusStrip1.TabIndex = 4
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'F24StatusLabel1
        '
        Me.F24StatusLabel1.AutoSize = False
        Me.F24StatusLabel1.Name = "F24StatusLabel1"
        Me.F24StatusLabel1.Size = New System.Drawing.Size(580, 17)
        Me.F24StatusLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'F24ProgressBar1
        '
        Me.F24ProgressBar1.Name = "F24ProgressBar1"
        Me.F24ProgressBar1.Size = New System.Drawing.Size(100, 16)
        '
        'FolderBrowserDialog1
        '
        Me.FolderBrowserDialog1.RootFolder = System.Environment.SpecialFolder.CommonApplicationData
        '
        'MonthCalendar1
        '
        Me.MonthCalendar1.Location = New System.Drawing.Point(469, 38)
        Me.MonthCalendar1.Name = "MonthCalendar1"
        Me.MonthCalendar1.TabIndex = 7
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CBI_radio_btn)
        Me.GroupBox1.Controls.Add(Me.AgenziaEntrate_radio_btn)
        Me.GroupBox1.Location = New System.Drawing.Point(315, 32)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(138, 91)
        Me.GroupBox1.TabIndex = 8
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Formato file"
        '
        'CBI_radio_btn
        '
        Me.CBI_radio_btn.AutoSize = True
        Me.CBI_radio_btn.Checked = True
        Me.CBI_radio_btn.Location = New System.Drawing.Point(14, 20)
        Me.CBI_radio_btn.Name = "CBI_radio_btn"
        Me.CBI_radio_btn.Size = New System.Drawing.Size(42, 17)
        Me.CBI_radio_btn.TabIndex = 8
        Me.CBI_radio_btn.TabStop = True
        Me.CBI_radio_btn.Text = "CBI"
        Me.CBI_radio_btn.UseVisualStyleBackColor = True
        '
        'AgenziaEntrate_radio_btn
        '
        Me.AgenziaEntrate_radio_btn.AutoSize = True
        Me.AgenziaEntrate_radio_btn.Location = New System.Drawing.Point(14, 43)
        Me.AgenziaEntrate_radio_btn.Name = "AgenziaEntrate_radio_btn"
        Me.AgenziaEntrate_radio_btn.Size = New System.Drawing.Size(100, 17)
        Me.AgenziaEntrate_radio_btn.TabIndex = 7
        Me.AgenziaEntrate_radio_btn.Text = "Agenzia Entrate"
        Me.AgenziaEntrate_radio_btn.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.f24directory)
        Me.GroupBox2.Controls.Add(Me.Seleziona_Button)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 32)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(297, 91)
        Me.GroupBox2.TabIndex = 9
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Directory File F24 generati"
        '
        'f24directory
        '
        Me.f24directory.Location = New System.Drawing.Point(6, 32)
        Me.f24directory.Name = "f24directory"
        Me.f24directory.Size = New System.Drawing.Size(213, 20)
        Me.f24directory.TabIndex = 1
        '
        'Seleziona_Button
        '
        Me.Seleziona_Button.Location = New System.Drawing.Point(225, 16)
        Me.Seleziona_Button.Name = "Seleziona_Button"
        Me.Seleziona_Button.Size = New System.Drawing.Size(66, 51)
        Me.Seleziona_Button.TabIndex = 2
        Me.Seleziona_Button.Text = "Seleziona Percorso"
        Me.Seleziona_Button.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.f24datapagamento)
        Me.GroupBox3.Controls.Add(Me.Stampa_Button)
        Me.GroupBox3.Controls.Add(Me.Genera_Button)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 131)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(441, 75)
        Me.GroupBox3.TabIndex = 10
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Data Versamento"
        '
        'f24datapagamento
        '
        Me.f24datapagamento.BackColor = System.Drawing.SystemColors.Control
        Me.f24datapagamento.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.f24datapagamento.Location = New System.Drawing.Point(6, 34)
        Me.f24datapagamento.Name = "f24datapagamento"
        Me.f24datapagamento.ReadOnly = True
        Me.f24datapagamento.Size = New System.Drawing.Size(66, 20)
        Me.f24datapagamento.TabIndex = 5
        '
        'Stampa_Button
        '
        Me.Stampa_Button.Location = New System.Drawing.Point(369, 19)
        Me.Stampa_Button.Name = "Stampa_Button"
        Me.Stampa_Button.Size = New System.Drawing.Size(66, 51)
        Me.Stampa_Button.TabIndex = 4
        Me.Stampa_Button.Text = "Stampa distinta"
        Me.Stampa_Button.UseVisualStyleBackColor = True
        '
        'PrintDialog1
        '
        Me.PrintDialog1.Document = Me.PrintDocument1
        Me.PrintDialog1.UseEXDialog = True
        '
        'PrintPreviewDialog1
        '
        Me.PrintPreviewDialog1.AutoScrollMargin = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDialog1.AutoScrollMinSize = New System.Drawing.Size(0, 0)
        Me.PrintPreviewDialog1.ClientSize = New System.Drawing.Size(400, 300)
        Me.PrintPreviewDialog1.Document = Me.PrintDocument1
        Me.PrintPreviewDialog1.Enabled = True
        Me.PrintPreviewDialog1.Icon = CType(resources.GetObject("PrintPreviewDialog1.Icon"), System.Drawing.Icon)
        Me.PrintPreviewDialog1.Name = "PrintPreviewDialog1"
        Me.PrintPreviewDialog1.Visible = False
        '
        'F24
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(714, 254)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.MonthCalendar1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "F24"
        Me.Text = "E2000 F24 Telematico  by Example srl  - tel 000 0000 000"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Genera_Button As System.Windows.Forms.Button
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents F24StatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents F24ProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents MonthCalendar1 As System.Windows.Forms.MonthCalendar
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents CBI_radio_btn As System.Windows.Forms.RadioButton
    Friend WithEvents AgenziaEntrate_radio_btn As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents f24directory As System.Windows.Forms.TextBox
    Friend WithEvents Seleziona_Button As System.Windows.Forms.Button
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents f24datapagamento As System.Windows.Forms.TextBox
    Friend WithEvents Stampa_Button As System.Windows.Forms.Button
    Friend WithEvents PrintDialog1 As System.Windows.Forms.PrintDialog
    Friend WithEvents PrintPreviewDialog1 As System.Windows.Forms.PrintPreviewDialog
    Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
End Class
