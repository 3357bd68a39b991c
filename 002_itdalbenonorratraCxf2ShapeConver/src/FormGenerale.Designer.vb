<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormGenerale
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
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormGenerale))
        Dim ListViewItem1 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"CXF elaborati: 2010"}, -1, System.Drawing.SystemColors.ControlText, System.Drawing.SystemColors.Window, New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte)))
        Dim ListViewItem2 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("CXF totali: 2010")
        Dim ListViewItem3 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Comuni eseguiti: 218"}, -1, System.Drawing.Color.Empty, System.Drawing.Color.Empty, New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte)))
        Dim ListViewItem4 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Comuni totali: 218")
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ImpostazioniToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImpostazioniGeneraliToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImpostazioniLogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.InformazioniSuCxf2ShapeConverterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.LinkLog = New System.Windows.Forms.LinkLabel()
        Me.GroupImpostazioni = New System.Windows.Forms.GroupBox()
        Me.PictureBoxWG = New System.Windows.Forms.PictureBox()
        Me.PictureBoxGB = New System.Windows.Forms.PictureBox()
        Me.PictureBoxCS = New System.Windows.Forms.PictureBox()
        Me.LabelWG = New System.Windows.Forms.Label()
        Me.LabelGB = New System.Windows.Forms.Label()
        Me.LabelCS = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.GroupConteggi = New System.Windows.Forms.GroupBox()
        Me.ListViewConteggi = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.GroupTempi = New System.Windows.Forms.GroupBox()
        Me.ProgBarDurata = New System.Windows.Forms.ProgressBar()
        Me.LblTempoTot = New System.Windows.Forms.Label()
        Me.Lbl_inizioElab = New System.Windows.Forms.Label()
        Me.GroupOperaz = New System.Windows.Forms.GroupBox()
        Me.RichOperazioni = New System.Windows.Forms.RichTextBox()
        Me.Btn_Annulla = New System.Windows.Forms.Button()
        Me.Btn_esegui = New System.Windows.Forms.Button()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupImpostazioni.SuspendLayout()
        CType(Me.PictureBoxWG, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxGB, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxCS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupConteggi.SuspendLayout()
        Me.GroupTempi.SuspendLayout()
        Me.GroupOperaz.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ImpostazioniToolStripMenuItem, Me.ToolStripMenuItem1})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(458, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ImpostazioniToolStripMenuItem
        '
        Me.ImpostazioniToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ImpostazioniGeneraliToolStripMenuItem, Me.ImpostazioniLogToolStripMenuItem})
        Me.ImpostazioniToolStripMenuItem.Name = "ImpostazioniToolStripMenuItem"
        Me.ImpostazioniToolStripMenuItem.Size = New System.Drawing.Size(79, 20)
        Me.ImpostazioniToolStripMenuItem.Text = "Impostazioni"
        '
        'ImpostazioniGeneraliToolStripMenuItem
        '
        Me.ImpostazioniGeneraliToolStripMenuItem.Name = "ImpostazioniGeneraliToolStripMenuItem"
        Me.ImpostazioniGeneraliToolStripMenuItem.Size = New System.Drawing.Size(187, 22)
        Me.ImpostazioniGeneraliToolStripMenuItem.Text = "Impostazioni Generali"
        '
        'ImpostazioniLogToolStripMenuItem
        '
        Me.ImpostazioniLogToolStripMenuItem.Name = "ImpostazioniLogToolStripMenuItem"
        Me.ImpostazioniLogToolStripMenuItem.Size = New System.Drawing.Size(187, 22)
        Me.ImpostazioniLogToolStripMenuItem.Text = "Impostazioni Log"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InformazioniSuCxf2ShapeConverterToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(24, 20)
        Me.ToolStripMenuItem1.Text = "?"
        '
        'InformazioniSuCxf2ShapeConverterToolStripMenuItem
        '
        Me.InformazioniSuCxf2ShapeConverterToolStripMenuItem.Name = "InformazioniSuCxf2ShapeConverterToolStripMenuItem"
        Me.InformazioniSuCxf2ShapeConverterToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.InformazioniSuCxf2ShapeConverterToolStripMenuItem.Text = "Informazioni su Cxf2ShapeConverter"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(0, 24)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(458, 68)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 1
        Me.PictureBox1.TabStop = False
        '
        'LinkLog
        '
        Me.LinkLog.AutoSize = True
        Me.LinkLog.LinkColor = System.Drawing.Color.RoyalBlue
        Me.LinkLog.Location = New System.Drawing.Point(19, 407)
        Me.LinkLog.Name = "LinkLog"
        Me.LinkLog.Size = New System.Drawing.Size(71, 13)
        Me.LinkLog.TabIndex = 33
        Me.LinkLog.TabStop = True
        Me.LinkLog.Text = "VisualizzaLog"
        '
        'GroupImpostazioni
        '
        Me.GroupImpostazioni.Controls.Add(Me.PictureBoxWG)
        Me.GroupImpostazioni.Controls.Add(Me.PictureBoxGB)
        Me.GroupImpostazioni.Controls.Add(Me.PictureBoxCS)
        Me.GroupImpostazioni.Controls.Add(Me.LabelWG)
        Me.GroupImpostazioni.Controls.Add(Me.LabelGB)
        Me.GroupImpostazioni.Controls.Add(Me.LabelCS)
        Me.GroupImpostazioni.Controls.Add(Me.Label7)
        Me.GroupImpostazioni.ForeColor = System.Drawing.Color.RoyalBlue
        Me.GroupImpostazioni.Location = New System.Drawing.Point(9, 98)
        Me.GroupImpostazioni.Name = "GroupImpostazioni"
        Me.GroupImpostazioni.Size = New System.Drawing.Size(441, 47)
        Me.GroupImpostazioni.TabIndex = 32
        Me.GroupImpostazioni.TabStop = False
        Me.GroupImpostazioni.Text = "Impostazioni conversione:"
        '
        'PictureBoxWG
        '
        Me.PictureBoxWG.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PictureBoxWG.Enabled = False
        Me.PictureBoxWG.Image = My.Resources.Resources.checkdn
        Me.PictureBoxWG.Location = New System.Drawing.Point(326, 21)
        Me.PictureBoxWG.Margin = New System.Windows.Forms.Padding(0)
        Me.PictureBoxWG.Name = "PictureBoxWG"
        Me.PictureBoxWG.Size = New System.Drawing.Size(14, 14)
        Me.PictureBoxWG.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxWG.TabIndex = 24
        Me.PictureBoxWG.TabStop = False
        '
        'PictureBoxGB
        '
        Me.PictureBoxGB.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PictureBoxGB.Image = My.Resources.Resources.checkdn
        Me.PictureBoxGB.Location = New System.Drawing.Point(225, 21)
        Me.PictureBoxGB.Name = "PictureBoxGB"
        Me.PictureBoxGB.Size = New System.Drawing.Size(14, 14)
        Me.PictureBoxGB.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxGB.TabIndex = 26
        Me.PictureBoxGB.TabStop = False
        '
        'PictureBoxCS
        '
        Me.PictureBoxCS.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PictureBoxCS.Image = My.Resources.Resources.checkdn
        Me.PictureBoxCS.Location = New System.Drawing.Point(120, 21)
        Me.PictureBoxCS.Margin = New System.Windows.Forms.Padding(0)
        Me.PictureBoxCS.Name = "PictureBoxCS"
        Me.PictureBoxCS.Size = New System.Drawing.Size(14, 14)
        Me.PictureBoxCS.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxCS.TabIndex = 32
        Me.PictureBoxCS.TabStop = False
        '
        'LabelWG
        '
        Me.LabelWG.AutoSize = True
        Me.LabelWG.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LabelWG.Location = New System.Drawing.Point(340, 22)
        Me.LabelWG.Name = "LabelWG"
        Me.LabelWG.Size = New System.Drawing.Size(85, 13)
        Me.LabelWG.TabIndex = 16
        Me.LabelWG.Text = "ETRS89-TM33n"
        '
        'LabelGB
        '
        Me.LabelGB.AutoSize = True
        Me.LabelGB.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LabelGB.Location = New System.Drawing.Point(239, 22)
        Me.LabelGB.Name = "LabelGB"
        Me.LabelGB.Size = New System.Drawing.Size(71, 13)
        Me.LabelGB.TabIndex = 14
        Me.LabelGB.Text = "Gauss-Boaga"
        '
        'LabelCS
        '
        Me.LabelCS.AutoSize = True
        Me.LabelCS.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LabelCS.Location = New System.Drawing.Point(134, 22)
        Me.LabelCS.Name = "LabelCS"
        Me.LabelCS.Size = New System.Drawing.Size(79, 13)
        Me.LabelCS.TabIndex = 12
        Me.LabelCS.Text = "Cassini-Soldner"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 22)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(98, 13)
        Me.Label7.TabIndex = 7
        Me.Label7.Text = "Sistema riferimento:"
        '
        'GroupConteggi
        '
        Me.GroupConteggi.Controls.Add(Me.ListViewConteggi)
        Me.GroupConteggi.ForeColor = System.Drawing.Color.RoyalBlue
        Me.GroupConteggi.Location = New System.Drawing.Point(321, 152)
        Me.GroupConteggi.Name = "GroupConteggi"
        Me.GroupConteggi.Size = New System.Drawing.Size(129, 169)
        Me.GroupConteggi.TabIndex = 31
        Me.GroupConteggi.TabStop = False
        Me.GroupConteggi.Text = "Conteggi:"
        '
        'ListViewConteggi
        '
        Me.ListViewConteggi.BackColor = System.Drawing.SystemColors.Window
        Me.ListViewConteggi.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.ListViewConteggi.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.ListViewConteggi.HideSelection = False
        ListViewItem1.UseItemStyleForSubItems = False
        ListViewItem2.UseItemStyleForSubItems = False
        ListViewItem3.UseItemStyleForSubItems = False
        ListViewItem4.UseItemStyleForSubItems = False
        Me.ListViewConteggi.Items.AddRange(New System.Windows.Forms.ListViewItem() {ListViewItem1, ListViewItem2, ListViewItem3, ListViewItem4})
        Me.ListViewConteggi.Location = New System.Drawing.Point(6, 19)
        Me.ListViewConteggi.MultiSelect = False
        Me.ListViewConteggi.Name = "ListViewConteggi"
        Me.ListViewConteggi.Scrollable = False
        Me.ListViewConteggi.Size = New System.Drawing.Size(116, 141)
        Me.ListViewConteggi.TabIndex = 0
        Me.ListViewConteggi.UseCompatibleStateImageBehavior = False
        Me.ListViewConteggi.View = System.Windows.Forms.View.List
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Numero CXF elaborati"
        Me.ColumnHeader1.Width = 200
        '
        'GroupTempi
        '
        Me.GroupTempi.Controls.Add(Me.ProgBarDurata)
        Me.GroupTempi.Controls.Add(Me.LblTempoTot)
        Me.GroupTempi.Controls.Add(Me.Lbl_inizioElab)
        Me.GroupTempi.ForeColor = System.Drawing.Color.RoyalBlue
        Me.GroupTempi.Location = New System.Drawing.Point(9, 327)
        Me.GroupTempi.Name = "GroupTempi"
        Me.GroupTempi.Size = New System.Drawing.Size(441, 64)
        Me.GroupTempi.TabIndex = 30
        Me.GroupTempi.TabStop = False
        Me.GroupTempi.Text = "Tempistiche"
        '
        'ProgBarDurata
        '
        Me.ProgBarDurata.ForeColor = System.Drawing.Color.RoyalBlue
        Me.ProgBarDurata.Location = New System.Drawing.Point(8, 44)
        Me.ProgBarDurata.Name = "ProgBarDurata"
        Me.ProgBarDurata.Size = New System.Drawing.Size(424, 10)
        Me.ProgBarDurata.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgBarDurata.TabIndex = 3
        '
        'LblTempoTot
        '
        Me.LblTempoTot.AutoSize = True
        Me.LblTempoTot.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblTempoTot.Location = New System.Drawing.Point(334, 21)
        Me.LblTempoTot.Name = "LblTempoTot"
        Me.LblTempoTot.Size = New System.Drawing.Size(101, 13)
        Me.LblTempoTot.TabIndex = 1
        Me.LblTempoTot.Text = "Durata totale: 11:07"
        '
        'Lbl_inizioElab
        '
        Me.Lbl_inizioElab.AutoSize = True
        Me.Lbl_inizioElab.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Lbl_inizioElab.Location = New System.Drawing.Point(8, 21)
        Me.Lbl_inizioElab.Name = "Lbl_inizioElab"
        Me.Lbl_inizioElab.Size = New System.Drawing.Size(190, 13)
        Me.Lbl_inizioElab.TabIndex = 0
        Me.Lbl_inizioElab.Text = "Inizio Elaborazione: 11:07 11 mar 2011"
        '
        'GroupOperaz
        '
        Me.GroupOperaz.Controls.Add(Me.RichOperazioni)
        Me.GroupOperaz.ForeColor = System.Drawing.Color.RoyalBlue
        Me.GroupOperaz.Location = New System.Drawing.Point(9, 152)
        Me.GroupOperaz.Name = "GroupOperaz"
        Me.GroupOperaz.Size = New System.Drawing.Size(307, 169)
        Me.GroupOperaz.TabIndex = 29
        Me.GroupOperaz.TabStop = False
        Me.GroupOperaz.Text = "Dettagli:"
        '
        'RichOperazioni
        '
        Me.RichOperazioni.BackColor = System.Drawing.SystemColors.Window
        Me.RichOperazioni.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.RichOperazioni.ForeColor = System.Drawing.SystemColors.WindowText
        Me.RichOperazioni.Location = New System.Drawing.Point(6, 19)
        Me.RichOperazioni.Name = "RichOperazioni"
        Me.RichOperazioni.ReadOnly = True
        Me.RichOperazioni.Size = New System.Drawing.Size(295, 141)
        Me.RichOperazioni.TabIndex = 0
        Me.RichOperazioni.TabStop = False
        Me.RichOperazioni.Text = ""
        '
        'Btn_Annulla
        '
        Me.Btn_Annulla.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btn_Annulla.Location = New System.Drawing.Point(368, 401)
        Me.Btn_Annulla.Name = "Btn_Annulla"
        Me.Btn_Annulla.Size = New System.Drawing.Size(76, 25)
        Me.Btn_Annulla.TabIndex = 28
        Me.Btn_Annulla.Text = "Annulla"
        Me.Btn_Annulla.UseVisualStyleBackColor = True
        '
        'Btn_esegui
        '
        Me.Btn_esegui.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btn_esegui.Location = New System.Drawing.Point(273, 401)
        Me.Btn_esegui.Name = "Btn_esegui"
        Me.Btn_esegui.Size = New System.Drawing.Size(76, 25)
        Me.Btn_esegui.TabIndex = 27
        Me.Btn_esegui.Text = "Esegui"
        Me.Btn_esegui.UseVisualStyleBackColor = True
        '
        'FormGenerale
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(458, 435)
        Me.Controls.Add(Me.LinkLog)
        Me.Controls.Add(Me.GroupImpostazioni)
        Me.Controls.Add(Me.GroupConteggi)
        Me.Controls.Add(Me.GroupTempi)
        Me.Controls.Add(Me.GroupOperaz)
        Me.Controls.Add(Me.Btn_Annulla)
        Me.Controls.Add(Me.Btn_esegui)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "FormGenerale"
        Me.Text = "Cxf2ShapeConverter"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupImpostazioni.ResumeLayout(False)
        Me.GroupImpostazioni.PerformLayout()
        CType(Me.PictureBoxWG, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxGB, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxCS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupConteggi.ResumeLayout(False)
        Me.GroupTempi.ResumeLayout(False)
        Me.GroupTempi.PerformLayout()
        Me.GroupOperaz.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ImpostazioniToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImpostazioniGeneraliToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImpostazioniLogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InformazioniSuCxf2ShapeConverterToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents LinkLog As System.Windows.Forms.LinkLabel
    Friend WithEvents GroupImpostazioni As System.Windows.Forms.GroupBox
    Friend WithEvents PictureBoxWG As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBoxGB As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBoxCS As System.Windows.Forms.PictureBox
    Friend WithEvents LabelWG As System.Windows.Forms.Label
    Friend WithEvents LabelGB As System.Windows.Forms.Label
    Friend WithEvents LabelCS As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents GroupConteggi As System.Windows.Forms.GroupBox
    Friend WithEvents ListViewConteggi As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents GroupTempi As System.Windows.Forms.GroupBox
    Friend WithEvents ProgBarDurata As System.Windows.Forms.ProgressBar
    Friend WithEvents LblTempoTot As System.Windows.Forms.Label
    Friend WithEvents Lbl_inizioElab As System.Windows.Forms.Label
    Friend WithEvents GroupOperaz As System.Windows.Forms.GroupBox
    Friend WithEvents RichOperazioni As System.Windows.Forms.RichTextBox
    Friend WithEvents Btn_Annulla As System.Windows.Forms.Button
    Friend WithEvents Btn_esegui As System.Windows.Forms.Button

End Class
