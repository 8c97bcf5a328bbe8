<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class principale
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(principale))
        Me.temporizzatore = New System.Windows.Forms.Timer(Me.components)
        Me.Button2 = New System.Windows.Forms.Button()
        Me.elaborazione = New System.Windows.Forms.Label()
        Me.elaborazioni = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.timerprogrammaiscrizioni = New System.Windows.Forms.Timer(Me.components)
        Me.Button1 = New System.Windows.Forms.Button()
        Me.versione = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.wd = New System.Windows.Forms.Timer(Me.components)
        Me.Button5 = New System.Windows.Forms.Button()
        Me.timerfast = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.impostazionivideo = New System.Windows.Forms.Label()
        Me.timerclassifiche = New System.Windows.Forms.Timer(Me.components)
        Me.Button6 = New System.Windows.Forms.Button()
        Me.timerisrizioni = New System.Windows.Forms.Timer(Me.components)
        Me.Button7 = New System.Windows.Forms.Button()
        Me.attivalog = New System.Windows.Forms.CheckBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'temporizzatore
        '
        Me.temporizzatore.Interval = 10000
        '
        'Button2
        '
        Me.Button2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button2.Location = New System.Drawing.Point(18, 12)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(72, 43)
        Me.Button2.TabIndex = 2
        Me.Button2.Text = "Stop!"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'elaborazione
        '
        Me.elaborazione.AutoSize = True
        Me.elaborazione.Font = New System.Drawing.Font("Georgia", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.elaborazione.ForeColor = System.Drawing.SystemColors.MenuHighlight
        Me.elaborazione.Location = New System.Drawing.Point(15, 374)
        Me.elaborazione.Name = "elaborazione"
        Me.elaborazione.Size = New System.Drawing.Size(101, 16)
        Me.elaborazione.TabIndex = 3
        Me.elaborazione.Text = "elaborazione"
        '
        'elaborazioni
        '
        Me.elaborazioni.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.elaborazioni.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4})
        Me.elaborazioni.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.elaborazioni.FullRowSelect = True
        Me.elaborazioni.GridLines = True
        Me.elaborazioni.HideSelection = False
        Me.elaborazioni.HotTracking = True
        Me.elaborazioni.HoverSelection = True
        Me.elaborazioni.Location = New System.Drawing.Point(18, 101)
        Me.elaborazioni.MultiSelect = False
        Me.elaborazioni.Name = "elaborazioni"
        Me.elaborazioni.Size = New System.Drawing.Size(1158, 266)
        Me.elaborazioni.TabIndex = 4
        Me.elaborazioni.UseCompatibleStateImageBehavior = False
        Me.elaborazioni.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Operazione"
        Me.ColumnHeader1.Width = 114
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Inizio"
        Me.ColumnHeader2.Width = 196
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Descrizione"
        Me.ColumnHeader3.Width = 270
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Esito"
        Me.ColumnHeader4.Width = 571
        '
        'timerprogrammaiscrizioni
        '
        Me.timerprogrammaiscrizioni.Interval = 30000
        '
        'Button1
        '
        Me.Button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(96, 12)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(72, 43)
        Me.Button1.TabIndex = 5
        Me.Button1.Text = "Exit"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'versione
        '
        Me.versione.AutoSize = True
        Me.versione.Font = New System.Drawing.Font("Georgia", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.versione.ForeColor = System.Drawing.Color.DarkRed
        Me.versione.Location = New System.Drawing.Point(12, 417)
        Me.versione.Name = "versione"
        Me.versione.Size = New System.Drawing.Size(273, 16)
        Me.versione.TabIndex = 6
        Me.versione.Text = "GGLive20 - Versione del 05/02/2020"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImage = CType(resources.GetObject("PictureBox1.BackgroundImage"), System.Drawing.Image)
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBox1.Location = New System.Drawing.Point(1041, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(207, 73)
        Me.PictureBox1.TabIndex = 7
        Me.PictureBox1.TabStop = False
        '
        'Button3
        '
        Me.Button3.BackColor = System.Drawing.SystemColors.Window
        Me.Button3.BackgroundImage = CType(resources.GetObject("Button3.BackgroundImage"), System.Drawing.Image)
        Me.Button3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button3.Location = New System.Drawing.Point(1183, 169)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(65, 62)
        Me.Button3.TabIndex = 8
        Me.Button3.UseVisualStyleBackColor = False
        '
        'Button4
        '
        Me.Button4.BackColor = System.Drawing.SystemColors.Window
        Me.Button4.BackgroundImage = CType(resources.GetObject("Button4.BackgroundImage"), System.Drawing.Image)
        Me.Button4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button4.Enabled = False
        Me.Button4.Location = New System.Drawing.Point(1183, 101)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(65, 62)
        Me.Button4.TabIndex = 9
        Me.Button4.UseVisualStyleBackColor = False
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.NotifyIcon1.BalloonTipTitle = "GestGare Live Results 2020"
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "GestGare Live Results 2020" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.NotifyIcon1.Visible = True
        '
        'wd
        '
        Me.wd.Interval = 2500
        '
        'Button5
        '
        Me.Button5.BackgroundImage = CType(resources.GetObject("Button5.BackgroundImage"), System.Drawing.Image)
        Me.Button5.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button5.Enabled = False
        Me.Button5.Location = New System.Drawing.Point(1183, 237)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(65, 62)
        Me.Button5.TabIndex = 10
        Me.Button5.UseVisualStyleBackColor = True
        '
        'timerfast
        '
        Me.timerfast.Interval = 1000
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Georgia", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.DarkRed
        Me.Label1.Location = New System.Drawing.Point(15, 82)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(83, 16)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Log Errori"
        '
        'impostazionivideo
        '
        Me.impostazionivideo.AutoSize = True
        Me.impostazionivideo.Font = New System.Drawing.Font("Georgia", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.impostazionivideo.ForeColor = System.Drawing.SystemColors.MenuHighlight
        Me.impostazionivideo.Location = New System.Drawing.Point(15, 390)
        Me.impostazionivideo.Name = "impostazionivideo"
        Me.impostazionivideo.Size = New System.Drawing.Size(0, 16)
        Me.impostazionivideo.TabIndex = 12
        '
        'timerclassifiche
        '
        Me.timerclassifiche.Interval = 120000
        '
        'Button6
        '
        Me.Button6.BackgroundImage = CType(resources.GetObject("Button6.BackgroundImage"), System.Drawing.Image)
        Me.Button6.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button6.Location = New System.Drawing.Point(1182, 305)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(65, 62)
        Me.Button6.TabIndex = 13
        Me.Button6.UseVisualStyleBackColor = True
        '
        'timerisrizioni
        '
        Me.timerisrizioni.Interval = 300000
        '
        'Button7
        '
        Me.Button7.BackgroundImage = CType(resources.GetObject("Button7.BackgroundImage"), System.Drawing.Image)
        Me.Button7.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button7.Enabled = False
        Me.Button7.Location = New System.Drawing.Point(1182, 373)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(65, 62)
        Me.Button7.TabIndex = 14
        Me.Button7.TabStop = False
        Me.Button7.UseVisualStyleBackColor = True
        Me.Button7.Visible = False
        '
        'attivalog
        '
        Me.attivalog.AutoSize = True
        Me.attivalog.Location = New System.Drawing.Point(222, 26)
        Me.attivalog.Name = "attivalog"
        Me.attivalog.Size = New System.Drawing.Size(227, 17)
        Me.attivalog.TabIndex = 15
        Me.attivalog.Text = "Attiva LOG lettura ELFIPA per REAL TIME"
        Me.attivalog.UseVisualStyleBackColor = True
        Me.attivalog.Visible = False
        '
        'principale
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(1254, 443)
        Me.Controls.Add(Me.attivalog)
        Me.Controls.Add(Me.Button7)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.impostazionivideo)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.versione)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.elaborazioni)
        Me.Controls.Add(Me.elaborazione)
        Me.Controls.Add(Me.Button2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "principale"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GGLive 20"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents temporizzatore As System.Windows.Forms.Timer
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents elaborazione As System.Windows.Forms.Label
    Friend WithEvents elaborazioni As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents timerprogrammaiscrizioni As System.Windows.Forms.Timer
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents versione As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents wd As System.Windows.Forms.Timer
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents timerfast As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents impostazionivideo As System.Windows.Forms.Label
    Friend WithEvents timerclassifiche As System.Windows.Forms.Timer
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents timerisrizioni As System.Windows.Forms.Timer
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents attivalog As System.Windows.Forms.CheckBox

End Class
