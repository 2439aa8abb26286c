Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents lstStuff As System.Windows.Forms.ComboBox
    Friend WithEvents txtSpeed As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtDrawWidth As System.Windows.Forms.NumericUpDown
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lstStuff = New System.Windows.Forms.ComboBox()
        Me.txtSpeed = New System.Windows.Forms.NumericUpDown()
        Me.txtDrawWidth = New System.Windows.Forms.NumericUpDown()
        CType(Me.txtSpeed, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtDrawWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lstStuff
        '
        Me.lstStuff.CausesValidation = False
        Me.lstStuff.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.lstStuff.Items.AddRange(New Object() {"Air", "Sand", "Brick", "Water", "Plant", "Fire", "Oil", "Salt", "Salt Water", "Wood", "Water Spout", "Oil Spout", "Torch", "Wood Dust", "Skrolly", "Mold"})
        Me.lstStuff.Location = New System.Drawing.Point(0, 0)
        Me.lstStuff.MaxDropDownItems = 20
        Me.lstStuff.Name = "lstStuff"
        Me.lstStuff.Size = New System.Drawing.Size(72, 21)
        Me.lstStuff.TabIndex = 0
        '
        'txtSpeed
        '
        Me.txtSpeed.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSpeed.Location = New System.Drawing.Point(104, 0)
        Me.txtSpeed.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.txtSpeed.Name = "txtSpeed"
        Me.txtSpeed.Size = New System.Drawing.Size(40, 13)
        Me.txtSpeed.TabIndex = 1
        Me.txtSpeed.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'txtDrawWidth
        '
        Me.txtDrawWidth.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDrawWidth.Location = New System.Drawing.Point(72, 0)
        Me.txtDrawWidth.Maximum = New Decimal(New Integer() {9, 0, 0, 0})
        Me.txtDrawWidth.Name = "txtDrawWidth"
        Me.txtDrawWidth.Size = New System.Drawing.Size(32, 13)
        Me.txtDrawWidth.TabIndex = 2
        Me.txtDrawWidth.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(480, 421)
        Me.Controls.Add(Me.txtDrawWidth)
        Me.Controls.Add(Me.txtSpeed)
        Me.Controls.Add(Me.lstStuff)
        Me.Name = "frmMain"
        Me.Text = "ZoopSand"
        CType(Me.txtSpeed, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtDrawWidth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
