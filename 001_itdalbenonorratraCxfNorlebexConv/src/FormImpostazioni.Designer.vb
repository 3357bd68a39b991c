<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormImpostazioni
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormImpostazioni))
        Me.Txt_pathCXF = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Btn_Annulla = New System.Windows.Forms.Button()
        Me.Btn_esegui = New System.Windows.Forms.Button()
        Me.Btn_cercaCxf = New System.Windows.Forms.Button()
        Me.Txt_cartellaOut = New System.Windows.Forms.TextBox()
        Me.Btn_CercaOut = New System.Windows.Forms.Button()
        Me.CheckShape = New System.Windows.Forms.CheckBox()
        Me.CheckDXF = New System.Windows.Forms.CheckBox()
        Me.CheckCXFGB = New System.Windows.Forms.CheckBox()
        Me.GroupOpzioni = New System.Windows.Forms.GroupBox()
        Me.CheckGaussBoaga = New System.Windows.Forms.CheckBox()
        Me.CheckCassini = New System.Windows.Forms.CheckBox()
        Me.CheckUTM = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.CheckCensuario = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.DateTimePicker1 = New System.Windows.Forms.DateTimePicker()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.GroupOpzioni.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Txt_pathCXF
        '
        Me.Txt_pathCXF.Location = New System.Drawing.Point(213, 13)
        Me.Txt_pathCXF.Name = "Txt_pathCXF"
        Me.Txt_pathCXF.Size = New System.Drawing.Size(186, 20)
        Me.Txt_pathCXF.TabIndex = 32
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(96, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(89, 13)
        Me.Label2.TabIndex = 31
        Me.Label2.Text = "Cartella di output:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(96, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(118, 13)
        Me.Label1.TabIndex = 30
        Me.Label1.Text = "Cartella CXF convertire:"
        '
        'Btn_Annulla
        '
        Me.Btn_Annulla.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btn_Annulla.Location = New System.Drawing.Point(386, 239)
        Me.Btn_Annulla.Name = "Btn_Annulla"
        Me.Btn_Annulla.Size = New System.Drawing.Size(76, 25)
        Me.Btn_Annulla.TabIndex = 29
        Me.Btn_Annulla.Text = "Chiudi"
        Me.Btn_Annulla.UseVisualStyleBackColor = True
        '
        'Btn_esegui
        '
        Me.Btn_esegui.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btn_esegui.Location = New System.Drawing.Point(301, 239)
        Me.Btn_esegui.Name = "Btn_esegui"
        Me.Btn_esegui.Size = New System.Drawing.Size(76, 25)
        Me.Btn_esegui.TabIndex = 28
        Me.Btn_esegui.Text = "Applica"
        Me.Btn_esegui.UseVisualStyleBackColor = True
        '
        'Btn_cercaCxf
        '
        Me.Btn_cercaCxf.Location = New System.Drawing.Point(406, 12)
        Me.Btn_cercaCxf.Name = "Btn_cercaCxf"
        Me.Btn_cercaCxf.Size = New System.Drawing.Size(56, 23)
        Me.Btn_cercaCxf.TabIndex = 33
        Me.Btn_cercaCxf.Text = "Cerca"
        Me.Btn_cercaCxf.UseVisualStyleBackColor = True
        '
        'Txt_cartellaOut
        '
        Me.Txt_cartellaOut.Location = New System.Drawing.Point(213, 39)
        Me.Txt_cartellaOut.Name = "Txt_cartellaOut"
        Me.Txt_cartellaOut.Size = New System.Drawing.Size(186, 20)
        Me.Txt_cartellaOut.TabIndex = 34
        '
        'Btn_CercaOut
        '
        Me.Btn_CercaOut.Location = New System.Drawing.Point(406, 38)
        Me.Btn_CercaOut.Name = "Btn_CercaOut"
        Me.Btn_CercaOut.Size = New System.Drawing.Size(56, 23)
        Me.Btn_CercaOut.TabIndex = 35
        Me.Btn_CercaOut.Text = "Cerca"
        Me.Btn_CercaOut.UseVisualStyleBackColor = True
        '
        'CheckShape
        '
        Me.CheckShape.AutoSize = True
        Me.CheckShape.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckShape.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckShape.Location = New System.Drawing.Point(6, 39)
        Me.CheckShape.Name = "CheckShape"
        Me.CheckShape.Size = New System.Drawing.Size(73, 17)
        Me.CheckShape.TabIndex = 15
        Me.CheckShape.Text = "ShapeFile"
        Me.CheckShape.UseVisualStyleBackColor = True
        '
        'CheckDXF
        '
        Me.CheckDXF.AutoSize = True
        Me.CheckDXF.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckDXF.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckDXF.Location = New System.Drawing.Point(6, 18)
        Me.CheckDXF.Name = "CheckDXF"
        Me.CheckDXF.Size = New System.Drawing.Size(47, 17)
        Me.CheckDXF.TabIndex = 14
        Me.CheckDXF.Text = "DXF"
        Me.CheckDXF.UseVisualStyleBackColor = True
        '
        'CheckCXFGB
        '
        Me.CheckCXFGB.AutoSize = True
        Me.CheckCXFGB.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckCXFGB.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckCXFGB.Location = New System.Drawing.Point(6, 60)
        Me.CheckCXFGB.Name = "CheckCXFGB"
        Me.CheckCXFGB.Size = New System.Drawing.Size(92, 17)
        Me.CheckCXFGB.TabIndex = 16
        Me.CheckCXFGB.Text = "CXF convertiti"
        Me.CheckCXFGB.UseVisualStyleBackColor = True
        '
        'GroupOpzioni
        '
        Me.GroupOpzioni.Controls.Add(Me.CheckCXFGB)
        Me.GroupOpzioni.Controls.Add(Me.CheckDXF)
        Me.GroupOpzioni.Controls.Add(Me.CheckShape)
        Me.GroupOpzioni.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupOpzioni.ForeColor = System.Drawing.SystemColors.Desktop
        Me.GroupOpzioni.Location = New System.Drawing.Point(253, 92)
        Me.GroupOpzioni.Name = "GroupOpzioni"
        Me.GroupOpzioni.Size = New System.Drawing.Size(209, 84)
        Me.GroupOpzioni.TabIndex = 36
        Me.GroupOpzioni.TabStop = False
        Me.GroupOpzioni.Text = "Formati opzionali:"
        '
        'CheckGaussBoaga
        '
        Me.CheckGaussBoaga.AutoSize = True
        Me.CheckGaussBoaga.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckGaussBoaga.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckGaussBoaga.Location = New System.Drawing.Point(6, 39)
        Me.CheckGaussBoaga.Name = "CheckGaussBoaga"
        Me.CheckGaussBoaga.Size = New System.Drawing.Size(90, 17)
        Me.CheckGaussBoaga.TabIndex = 15
        Me.CheckGaussBoaga.Text = "Gauss-Boaga"
        Me.CheckGaussBoaga.UseVisualStyleBackColor = True
        '
        'CheckCassini
        '
        Me.CheckCassini.AutoSize = True
        Me.CheckCassini.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckCassini.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckCassini.Location = New System.Drawing.Point(6, 18)
        Me.CheckCassini.Name = "CheckCassini"
        Me.CheckCassini.Size = New System.Drawing.Size(98, 17)
        Me.CheckCassini.TabIndex = 14
        Me.CheckCassini.Text = "Cassini-Soldner"
        Me.CheckCassini.UseVisualStyleBackColor = True
        '
        'CheckUTM
        '
        Me.CheckUTM.AutoSize = True
        Me.CheckUTM.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckUTM.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckUTM.Location = New System.Drawing.Point(6, 60)
        Me.CheckUTM.Name = "CheckUTM"
        Me.CheckUTM.Size = New System.Drawing.Size(104, 17)
        Me.CheckUTM.TabIndex = 16
        Me.CheckUTM.Text = "ETRS89-TM33n"
        Me.CheckUTM.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CheckUTM)
        Me.GroupBox1.Controls.Add(Me.CheckCassini)
        Me.GroupBox1.Controls.Add(Me.CheckGaussBoaga)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.ForeColor = System.Drawing.SystemColors.Desktop
        Me.GroupBox1.Location = New System.Drawing.Point(15, 92)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(209, 84)
        Me.GroupBox1.TabIndex = 37
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Scelta del datum:"
        '
        'CheckCensuario
        '
        Me.CheckCensuario.AutoSize = True
        Me.CheckCensuario.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckCensuario.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckCensuario.Location = New System.Drawing.Point(6, 21)
        Me.CheckCensuario.Name = "CheckCensuario"
        Me.CheckCensuario.Size = New System.Drawing.Size(224, 17)
        Me.CheckCensuario.TabIndex = 14
        Me.CheckCensuario.Text = "Comune Censuario in FOGLIO_MAPPALE"
        Me.CheckCensuario.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.CheckCensuario)
        Me.GroupBox2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.ForeColor = System.Drawing.SystemColors.Desktop
        Me.GroupBox2.Location = New System.Drawing.Point(15, 182)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(447, 47)
        Me.GroupBox2.TabIndex = 38
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Opzioni disponibili:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(96, 69)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(81, 13)
        Me.Label3.TabIndex = 39
        Me.Label3.Text = "Data di scarico:"
        '
        'DateTimePicker1
        '
        Me.DateTimePicker1.Location = New System.Drawing.Point(213, 65)
        Me.DateTimePicker1.Name = "DateTimePicker1"
        Me.DateTimePicker1.Size = New System.Drawing.Size(186, 20)
        Me.DateTimePicker1.TabIndex = 40
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(15, 13)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(77, 72)
        Me.PictureBox1.TabIndex = 41
        Me.PictureBox1.TabStop = False
        '
        'FormImpostazioni
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(476, 276)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.DateTimePicker1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupOpzioni)
        Me.Controls.Add(Me.Btn_CercaOut)
        Me.Controls.Add(Me.Txt_cartellaOut)
        Me.Controls.Add(Me.Btn_cercaCxf)
        Me.Controls.Add(Me.Txt_pathCXF)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Btn_Annulla)
        Me.Controls.Add(Me.Btn_esegui)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormImpostazioni"
        Me.Text = " Cxf Norlebex Converter"
        Me.GroupOpzioni.ResumeLayout(False)
        Me.GroupOpzioni.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Txt_pathCXF As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Btn_Annulla As System.Windows.Forms.Button
    Friend WithEvents Btn_esegui As System.Windows.Forms.Button
    Friend WithEvents Btn_cercaCxf As System.Windows.Forms.Button
    Friend WithEvents Txt_cartellaOut As System.Windows.Forms.TextBox
    Friend WithEvents Btn_CercaOut As System.Windows.Forms.Button
    Friend WithEvents CheckShape As System.Windows.Forms.CheckBox
    Friend WithEvents CheckDXF As System.Windows.Forms.CheckBox
    Friend WithEvents CheckCXFGB As System.Windows.Forms.CheckBox
    Friend WithEvents GroupOpzioni As System.Windows.Forms.GroupBox
    Friend WithEvents CheckGaussBoaga As System.Windows.Forms.CheckBox
    Friend WithEvents CheckCassini As System.Windows.Forms.CheckBox
    Friend WithEvents CheckUTM As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckCensuario As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents DateTimePicker1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
End Class
