<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class midaVo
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(midaVo))
        Me.lblValue1 = New System.Windows.Forms.Label()
        Me.lblUnit1 = New System.Windows.Forms.Label()
        Me.lblUnit2 = New System.Windows.Forms.Label()
        Me.lblValue2 = New System.Windows.Forms.Label()
        Me.tim = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'lblValue1
        '
        Me.lblValue1.Font = New System.Drawing.Font("unit_a3", 189.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblValue1.ForeColor = System.Drawing.Color.Black
        Me.lblValue1.Location = New System.Drawing.Point(0, 157)
        Me.lblValue1.Margin = New System.Windows.Forms.Padding(0)
        Me.lblValue1.Name = "lblValue1"
        Me.lblValue1.Size = New System.Drawing.Size(731, 234)
        Me.lblValue1.TabIndex = 0
        Me.lblValue1.Text = "-8.8888"
        Me.lblValue1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblUnit1
        '
        Me.lblUnit1.Font = New System.Drawing.Font("Microsoft Sans Serif", 45.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUnit1.ForeColor = System.Drawing.Color.Black
        Me.lblUnit1.Location = New System.Drawing.Point(672, 218)
        Me.lblUnit1.Margin = New System.Windows.Forms.Padding(0)
        Me.lblUnit1.Name = "lblUnit1"
        Me.lblUnit1.Size = New System.Drawing.Size(241, 173)
        Me.lblUnit1.TabIndex = 1
        Me.lblUnit1.Text = "mV AC+DC"
        '
        'lblUnit2
        '
        Me.lblUnit2.Font = New System.Drawing.Font("Microsoft Sans Serif", 28.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUnit2.ForeColor = System.Drawing.Color.Black
        Me.lblUnit2.Location = New System.Drawing.Point(764, 56)
        Me.lblUnit2.Name = "lblUnit2"
        Me.lblUnit2.Size = New System.Drawing.Size(149, 100)
        Me.lblUnit2.TabIndex = 3
        Me.lblUnit2.Text = "mV AC+DC"
        '
        'lblValue2
        '
        Me.lblValue2.Font = New System.Drawing.Font("unit_a3", 100.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblValue2.ForeColor = System.Drawing.Color.Black
        Me.lblValue2.Location = New System.Drawing.Point(378, 26)
        Me.lblValue2.Margin = New System.Windows.Forms.Padding(0)
        Me.lblValue2.Name = "lblValue2"
        Me.lblValue2.Size = New System.Drawing.Size(391, 136)
        Me.lblValue2.TabIndex = 2
        Me.lblValue2.Text = "-8.8888"
        Me.lblValue2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'tim
        '
        Me.tim.Enabled = True
        Me.tim.Interval = 50
        '
        'midaVo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(912, 400)
        Me.Controls.Add(Me.lblUnit2)
        Me.Controls.Add(Me.lblValue2)
        Me.Controls.Add(Me.lblUnit1)
        Me.Controls.Add(Me.lblValue1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(450, 250)
        Me.Name = "midaVo"
        Me.Text = "midaVo"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblValue1 As System.Windows.Forms.Label
    Friend WithEvents lblUnit1 As System.Windows.Forms.Label
    Friend WithEvents lblUnit2 As System.Windows.Forms.Label
    Friend WithEvents lblValue2 As System.Windows.Forms.Label
    Friend WithEvents tim As System.Windows.Forms.Timer

End Class
