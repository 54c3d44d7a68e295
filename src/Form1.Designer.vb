Partial Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    Friend WithEvents RadioButton_Nieokreslony As RadioButton
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents DGV As DataGridView
    Friend WithEvents GroupBox1 As GroupBox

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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Button_Wczytaj = New System.Windows.Forms.Button()
        Me.Button_Zapisz = New System.Windows.Forms.Button()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RadioButton_Nieokreslony = New System.Windows.Forms.RadioButton()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.DGV = New System.Windows.Forms.DataGridView()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        '_Form_Opcje
        '
        Me._Form_Opcje.Location = New System.Drawing.Point(176, 232)
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "*.xls"
        Me.OpenFileDialog1.Filter = "Excel 2007|*.xlsx|Excel 97-2003|*.xls"
        '
        'Button_Wczytaj
        '
        Me.Button_Wczytaj.BackgroundImage = CType(resources.GetObject("Button_Wczytaj.BackgroundImage"), System.Drawing.Image)
        Me.Button_Wczytaj.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Wczytaj.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Wczytaj.Image = CType(resources.GetObject("Button_Wczytaj.Image"), System.Drawing.Image)
        Me.Button_Wczytaj.Location = New System.Drawing.Point(12, 54)
        Me.Button_Wczytaj.Name = "Button_Wczytaj"
        Me.Button_Wczytaj.Size = New System.Drawing.Size(398, 58)
        Me.Button_Wczytaj.TabIndex = 79
        Me.Button_Wczytaj.Text = "Otwórz plik EPP"
        Me.Button_Wczytaj.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Wczytaj.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Wczytaj.UseVisualStyleBackColor = True
        '
        'Button_Zapisz
        '
        Me.Button_Zapisz.BackgroundImage = CType(resources.GetObject("Button_Zapisz.BackgroundImage"), System.Drawing.Image)
        Me.Button_Zapisz.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Zapisz.Enabled = False
        Me.Button_Zapisz.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Zapisz.Image = CType(resources.GetObject("Button_Zapisz.Image"), System.Drawing.Image)
        Me.Button_Zapisz.Location = New System.Drawing.Point(12, 218)
        Me.Button_Zapisz.Name = "Button_Zapisz"
        Me.Button_Zapisz.Size = New System.Drawing.Size(398, 58)
        Me.Button_Zapisz.TabIndex = 78
        Me.Button_Zapisz.Text = "Rozpocznij import"
        Me.Button_Zapisz.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Zapisz.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Zapisz.UseVisualStyleBackColor = True
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.BackColor = System.Drawing.Color.Transparent
        Me.RadioButton1.Checked = True
        Me.RadioButton1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RadioButton1.Location = New System.Drawing.Point(37, 163)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(196, 17)
        Me.RadioButton1.TabIndex = 86
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "Zakładaj brakujących kontrahentów"
        Me.RadioButton1.UseVisualStyleBackColor = False
        '
        'RadioButton_Nieokreslony
        '
        Me.RadioButton_Nieokreslony.AutoSize = True
        Me.RadioButton_Nieokreslony.BackColor = System.Drawing.Color.Transparent
        Me.RadioButton_Nieokreslony.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RadioButton_Nieokreslony.Location = New System.Drawing.Point(37, 186)
        Me.RadioButton_Nieokreslony.Name = "RadioButton_Nieokreslony"
        Me.RadioButton_Nieokreslony.Size = New System.Drawing.Size(343, 17)
        Me.RadioButton_Nieokreslony.TabIndex = 87
        Me.RadioButton_Nieokreslony.Text = "Dla brakujących kontrahentów użyj kontrahenta !NIEOKREŚLONY!"
        Me.RadioButton_Nieokreslony.UseVisualStyleBackColor = False
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox1.Checked = True
        Me.CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox1.Enabled = False
        Me.CheckBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox1.Location = New System.Drawing.Point(37, 131)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(182, 17)
        Me.CheckBox1.TabIndex = 88
        Me.CheckBox1.Text = "Odszukuj kontrahentów po NIP-ie"
        Me.CheckBox1.UseVisualStyleBackColor = False
        '
        'DGV
        '
        Me.DGV.AllowUserToAddRows = False
        Me.DGV.AllowUserToDeleteRows = False
        Me.DGV.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV.Location = New System.Drawing.Point(3, 16)
        Me.DGV.Name = "DGV"
        Me.DGV.ReadOnly = True
        Me.DGV.RowHeadersVisible = False
        Me.DGV.RowTemplate.Height = 16
        Me.DGV.Size = New System.Drawing.Size(834, 540)
        Me.DGV.TabIndex = 123
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox1.Controls.Add(Me.DGV)
        Me.GroupBox1.Location = New System.Drawing.Point(443, 38)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(840, 559)
        Me.GroupBox1.TabIndex = 124
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Wczytane dokumenty"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1295, 640)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.RadioButton_Nieokreslony)
        Me.Controls.Add(Me.Button_Wczytaj)
        Me.Controls.Add(Me.RadioButton1)
        Me.Controls.Add(Me.Button_Zapisz)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "Import VAT z EPP"
        Me.Controls.SetChildIndex(Me.Button_Zapisz, 0)
        Me.Controls.SetChildIndex(Me.RadioButton1, 0)
        Me.Controls.SetChildIndex(Me.Button_Wczytaj, 0)
        Me.Controls.SetChildIndex(Me.RadioButton_Nieokreslony, 0)
        Me.Controls.SetChildIndex(Me.CheckBox1, 0)
        Me.Controls.SetChildIndex(Me.GroupBox1, 0)
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Public WithEvents Button_Wczytaj As Button
    Public WithEvents Button_Zapisz As Button

End Class
