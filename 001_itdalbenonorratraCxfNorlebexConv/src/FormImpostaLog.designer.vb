<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormImpostaLog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormImpostaLog))
        Me.Annulla = New System.Windows.Forms.Button
        Me.Applica = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.rbDettagliate = New System.Windows.Forms.RadioButton
        Me.rbBase = New System.Windows.Forms.RadioButton
        Me.Label1 = New System.Windows.Forms.Label
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Annulla
        '
        Me.Annulla.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Annulla.Location = New System.Drawing.Point(172, 104)
        Me.Annulla.Name = "Annulla"
        Me.Annulla.Size = New System.Drawing.Size(76, 25)
        Me.Annulla.TabIndex = 15
        Me.Annulla.Text = "A&nnulla"
        '
        'Applica
        '
        Me.Applica.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Applica.Location = New System.Drawing.Point(79, 104)
        Me.Applica.Name = "Applica"
        Me.Applica.Size = New System.Drawing.Size(76, 25)
        Me.Applica.TabIndex = 14
        Me.Applica.Text = "&Applica"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.rbDettagliate)
        Me.Panel1.Controls.Add(Me.rbBase)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Panel1.Location = New System.Drawing.Point(12, 7)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(236, 85)
        Me.Panel1.TabIndex = 13
        '
        'rbDettagliate
        '
        Me.rbDettagliate.AllowDrop = True
        Me.rbDettagliate.AutoSize = True
        Me.rbDettagliate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbDettagliate.Location = New System.Drawing.Point(16, 57)
        Me.rbDettagliate.Name = "rbDettagliate"
        Me.rbDettagliate.Size = New System.Drawing.Size(76, 17)
        Me.rbDettagliate.TabIndex = 7
        Me.rbDettagliate.Text = "Dettagliate"
        '
        'rbBase
        '
        Me.rbBase.AllowDrop = True
        Me.rbBase.AutoSize = True
        Me.rbBase.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbBase.Location = New System.Drawing.Point(16, 37)
        Me.rbBase.Name = "rbBase"
        Me.rbBase.Size = New System.Drawing.Size(49, 17)
        Me.rbBase.TabIndex = 6
        Me.rbBase.Text = "Base"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(16, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(209, 13)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Informazioni sull'esecuzione del programma"
        '
        'FormImpostaLog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(262, 142)
        Me.Controls.Add(Me.Annulla)
        Me.Controls.Add(Me.Applica)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormImpostaLog"
        Me.Text = "CxfNorlebexConverter"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Annulla As System.Windows.Forms.Button
    Friend WithEvents Applica As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents rbDettagliate As System.Windows.Forms.RadioButton
    Friend WithEvents rbBase As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
