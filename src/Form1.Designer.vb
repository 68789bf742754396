<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Proto = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PortCom = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.PortSrv = New System.Windows.Forms.ComboBox()
        Me.stat = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Protokol váhy"
        '
        'Proto
        '
        Me.Proto.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Proto.FormattingEnabled = True
        Me.Proto.Items.AddRange(New Object() {"Continous", "CAS"})
        Me.Proto.Location = New System.Drawing.Point(96, 16)
        Me.Proto.Name = "Proto"
        Me.Proto.Size = New System.Drawing.Size(121, 21)
        Me.Proto.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(18, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "COM Port"
        '
        'PortCom
        '
        Me.PortCom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.PortCom.FormattingEnabled = True
        Me.PortCom.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6"})
        Me.PortCom.Location = New System.Drawing.Point(96, 43)
        Me.PortCom.Name = "PortCom"
        Me.PortCom.Size = New System.Drawing.Size(53, 21)
        Me.PortCom.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(18, 86)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(66, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Port Serveru"
        '
        'PortSrv
        '
        Me.PortSrv.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.PortSrv.FormattingEnabled = True
        Me.PortSrv.Items.AddRange(New Object() {"80", "8080"})
        Me.PortSrv.Location = New System.Drawing.Point(96, 83)
        Me.PortSrv.Name = "PortSrv"
        Me.PortSrv.Size = New System.Drawing.Size(53, 21)
        Me.PortSrv.TabIndex = 5
        '
        'stat
        '
        Me.stat.AutoSize = True
        Me.stat.BackColor = System.Drawing.Color.IndianRed
        Me.stat.Location = New System.Drawing.Point(18, 132)
        Me.stat.Name = "stat"
        Me.stat.Size = New System.Drawing.Size(79, 13)
        Me.stat.TabIndex = 6
        Me.stat.Text = "Server: Neběží"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(142, 127)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 7
        Me.Button1.Text = "Spustit server"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(259, 172)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.stat)
        Me.Controls.Add(Me.PortSrv)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.PortCom)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Proto)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Form1"
        Me.Text = "Demo WWW Scale"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Proto As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PortCom As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents PortSrv As System.Windows.Forms.ComboBox
    Friend WithEvents stat As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
