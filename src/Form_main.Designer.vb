<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_main
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form_main))
        Me.Label_watt = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label_ch1 = New System.Windows.Forms.Label()
        Me.Label_ch2 = New System.Windows.Forms.Label()
        Me.Button_connect = New System.Windows.Forms.Button()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.Label_seq = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Label_watt
        '
        Me.Label_watt.AutoSize = True
        Me.Label_watt.Font = New System.Drawing.Font("ＭＳ ゴシック", 36.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label_watt.Location = New System.Drawing.Point(12, 9)
        Me.Label_watt.Name = "Label_watt"
        Me.Label_watt.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label_watt.Size = New System.Drawing.Size(120, 48)
        Me.Label_watt.TabIndex = 0
        Me.Label_watt.Text = "   0"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("MS UI Gothic", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.Location = New System.Drawing.Point(121, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 33)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "W"
        '
        'Label_ch1
        '
        Me.Label_ch1.AutoSize = True
        Me.Label_ch1.Location = New System.Drawing.Point(12, 71)
        Me.Label_ch1.Name = "Label_ch1"
        Me.Label_ch1.Size = New System.Drawing.Size(39, 12)
        Me.Label_ch1.TabIndex = 2
        Me.Label_ch1.Text = "CH1=0"
        '
        'Label_ch2
        '
        Me.Label_ch2.AutoSize = True
        Me.Label_ch2.Location = New System.Drawing.Point(12, 87)
        Me.Label_ch2.Name = "Label_ch2"
        Me.Label_ch2.Size = New System.Drawing.Size(39, 12)
        Me.Label_ch2.TabIndex = 3
        Me.Label_ch2.Text = "CH2=0"
        '
        'Button_connect
        '
        Me.Button_connect.BackColor = System.Drawing.Color.LightCoral
        Me.Button_connect.Location = New System.Drawing.Point(89, 71)
        Me.Button_connect.Name = "Button_connect"
        Me.Button_connect.Size = New System.Drawing.Size(72, 31)
        Me.Button_connect.TabIndex = 4
        Me.Button_connect.Text = "----"
        Me.Button_connect.UseVisualStyleBackColor = False
        '
        'SerialPort1
        '
        Me.SerialPort1.BaudRate = 57600
        '
        'Label_seq
        '
        Me.Label_seq.AutoSize = True
        Me.Label_seq.Location = New System.Drawing.Point(11, 55)
        Me.Label_seq.Name = "Label_seq"
        Me.Label_seq.Size = New System.Drawing.Size(11, 12)
        Me.Label_seq.TabIndex = 10
        Me.Label_seq.Text = "-"
        '
        'Timer1
        '
        Me.Timer1.Interval = 10000
        '
        'Form_main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(171, 107)
        Me.Controls.Add(Me.Label_seq)
        Me.Controls.Add(Me.Button_connect)
        Me.Controls.Add(Me.Label_ch2)
        Me.Controls.Add(Me.Label_ch1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label_watt)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form_main"
        Me.Text = "Wmon"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label_watt As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label_ch1 As System.Windows.Forms.Label
    Friend WithEvents Label_ch2 As System.Windows.Forms.Label
    Friend WithEvents Button_connect As System.Windows.Forms.Button
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents Label_seq As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

End Class
