<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.btn_connect = New System.Windows.Forms.Button()
        Me.btn_scanports = New System.Windows.Forms.Button()
        Me.portlist = New System.Windows.Forms.ListBox()
        Me.BgWorker_Radio = New System.ComponentModel.BackgroundWorker()
        Me.btn_hello = New System.Windows.Forms.Button()
        Me.btn_shutdown = New System.Windows.Forms.Button()
        Me.lbl_success = New System.Windows.Forms.Label()
        Me.lbl_shutdown = New System.Windows.Forms.Label()
        Me.tmr_exit = New System.Windows.Forms.Timer(Me.components)
        Me.btn_man_mode = New System.Windows.Forms.Button()
        Me.lbl_man_mode = New System.Windows.Forms.Label()
        Me.tmr_send = New System.Windows.Forms.Timer(Me.components)
        Me.lbl_COMerror = New System.Windows.Forms.Label()
        Me.CB_topmost = New System.Windows.Forms.CheckBox()
        Me.tmr_wd = New System.Windows.Forms.Timer(Me.components)
        Me.tmr_pongVis = New System.Windows.Forms.Timer(Me.components)
        Me.lbl_WD_mode = New System.Windows.Forms.Label()
        Me.btn_ping = New System.Windows.Forms.Button()
        Me.btn_svc = New System.Windows.Forms.Button()
        Me.btn_WBCinfo = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btn_connect
        '
        Me.btn_connect.ForeColor = System.Drawing.Color.Black
        Me.btn_connect.Location = New System.Drawing.Point(12, 117)
        Me.btn_connect.Name = "btn_connect"
        Me.btn_connect.Size = New System.Drawing.Size(70, 37)
        Me.btn_connect.TabIndex = 62
        Me.btn_connect.Text = "connect"
        Me.btn_connect.UseVisualStyleBackColor = True
        '
        'btn_scanports
        '
        Me.btn_scanports.ForeColor = System.Drawing.Color.Black
        Me.btn_scanports.Location = New System.Drawing.Point(12, 74)
        Me.btn_scanports.Name = "btn_scanports"
        Me.btn_scanports.Size = New System.Drawing.Size(70, 37)
        Me.btn_scanports.TabIndex = 61
        Me.btn_scanports.Text = "scan ports"
        Me.btn_scanports.UseVisualStyleBackColor = True
        '
        'portlist
        '
        Me.portlist.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.portlist.FormattingEnabled = True
        Me.portlist.Location = New System.Drawing.Point(12, 12)
        Me.portlist.Name = "portlist"
        Me.portlist.ScrollAlwaysVisible = True
        Me.portlist.Size = New System.Drawing.Size(376, 56)
        Me.portlist.TabIndex = 59
        '
        'btn_hello
        '
        Me.btn_hello.Location = New System.Drawing.Point(100, 74)
        Me.btn_hello.Name = "btn_hello"
        Me.btn_hello.Size = New System.Drawing.Size(68, 23)
        Me.btn_hello.TabIndex = 63
        Me.btn_hello.Text = "hello"
        Me.btn_hello.UseVisualStyleBackColor = True
        Me.btn_hello.Visible = False
        '
        'btn_shutdown
        '
        Me.btn_shutdown.Location = New System.Drawing.Point(172, 74)
        Me.btn_shutdown.Name = "btn_shutdown"
        Me.btn_shutdown.Size = New System.Drawing.Size(68, 23)
        Me.btn_shutdown.TabIndex = 64
        Me.btn_shutdown.Text = "shutdown"
        Me.btn_shutdown.UseVisualStyleBackColor = True
        Me.btn_shutdown.Visible = False
        '
        'lbl_success
        '
        Me.lbl_success.AutoSize = True
        Me.lbl_success.ForeColor = System.Drawing.Color.LimeGreen
        Me.lbl_success.Location = New System.Drawing.Point(185, 180)
        Me.lbl_success.Name = "lbl_success"
        Me.lbl_success.Size = New System.Drawing.Size(51, 13)
        Me.lbl_success.TabIndex = 65
        Me.lbl_success.Text = "Success!"
        Me.lbl_success.Visible = False
        '
        'lbl_shutdown
        '
        Me.lbl_shutdown.AutoSize = True
        Me.lbl_shutdown.ForeColor = System.Drawing.Color.Crimson
        Me.lbl_shutdown.Location = New System.Drawing.Point(163, 180)
        Me.lbl_shutdown.Name = "lbl_shutdown"
        Me.lbl_shutdown.Size = New System.Drawing.Size(93, 13)
        Me.lbl_shutdown.TabIndex = 66
        Me.lbl_shutdown.Text = "Shutdown started!"
        Me.lbl_shutdown.Visible = False
        '
        'tmr_exit
        '
        Me.tmr_exit.Interval = 3000
        '
        'btn_man_mode
        '
        Me.btn_man_mode.Location = New System.Drawing.Point(320, 74)
        Me.btn_man_mode.Name = "btn_man_mode"
        Me.btn_man_mode.Size = New System.Drawing.Size(68, 23)
        Me.btn_man_mode.TabIndex = 67
        Me.btn_man_mode.Text = "manual on"
        Me.btn_man_mode.UseVisualStyleBackColor = True
        Me.btn_man_mode.Visible = False
        '
        'lbl_man_mode
        '
        Me.lbl_man_mode.AutoSize = True
        Me.lbl_man_mode.ForeColor = System.Drawing.Color.DarkOrange
        Me.lbl_man_mode.Location = New System.Drawing.Point(316, 124)
        Me.lbl_man_mode.Name = "lbl_man_mode"
        Me.lbl_man_mode.Size = New System.Drawing.Size(70, 13)
        Me.lbl_man_mode.TabIndex = 68
        Me.lbl_man_mode.Text = "manual mode"
        Me.lbl_man_mode.Visible = False
        '
        'tmr_send
        '
        Me.tmr_send.Interval = 1000
        '
        'lbl_COMerror
        '
        Me.lbl_COMerror.AutoSize = True
        Me.lbl_COMerror.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_COMerror.ForeColor = System.Drawing.Color.Crimson
        Me.lbl_COMerror.Location = New System.Drawing.Point(171, 145)
        Me.lbl_COMerror.Name = "lbl_COMerror"
        Me.lbl_COMerror.Size = New System.Drawing.Size(73, 16)
        Me.lbl_COMerror.TabIndex = 69
        Me.lbl_COMerror.Text = "COM Error!"
        Me.lbl_COMerror.Visible = False
        '
        'CB_topmost
        '
        Me.CB_topmost.AutoSize = True
        Me.CB_topmost.Location = New System.Drawing.Point(326, 176)
        Me.CB_topmost.Name = "CB_topmost"
        Me.CB_topmost.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.CB_topmost.Size = New System.Drawing.Size(63, 17)
        Me.CB_topmost.TabIndex = 70
        Me.CB_topmost.Text = "topmost"
        Me.CB_topmost.UseVisualStyleBackColor = True
        '
        'tmr_wd
        '
        Me.tmr_wd.Interval = 270000
        '
        'tmr_pongVis
        '
        Me.tmr_pongVis.Interval = 8000
        '
        'lbl_WD_mode
        '
        Me.lbl_WD_mode.AutoSize = True
        Me.lbl_WD_mode.ForeColor = System.Drawing.Color.DarkOrange
        Me.lbl_WD_mode.Location = New System.Drawing.Point(316, 138)
        Me.lbl_WD_mode.Name = "lbl_WD_mode"
        Me.lbl_WD_mode.Size = New System.Drawing.Size(55, 13)
        Me.lbl_WD_mode.TabIndex = 71
        Me.lbl_WD_mode.Text = "WD mode"
        Me.lbl_WD_mode.Visible = False
        '
        'btn_ping
        '
        Me.btn_ping.Location = New System.Drawing.Point(246, 74)
        Me.btn_ping.Name = "btn_ping"
        Me.btn_ping.Size = New System.Drawing.Size(68, 23)
        Me.btn_ping.TabIndex = 72
        Me.btn_ping.Text = "ping?"
        Me.btn_ping.UseVisualStyleBackColor = True
        Me.btn_ping.Visible = False
        '
        'btn_svc
        '
        Me.btn_svc.ForeColor = System.Drawing.Color.Black
        Me.btn_svc.Location = New System.Drawing.Point(12, 160)
        Me.btn_svc.Name = "btn_svc"
        Me.btn_svc.Size = New System.Drawing.Size(70, 37)
        Me.btn_svc.TabIndex = 73
        Me.btn_svc.Text = "start WBCsvc"
        Me.btn_svc.UseVisualStyleBackColor = True
        '
        'btn_WBCinfo
        '
        Me.btn_WBCinfo.Location = New System.Drawing.Point(100, 103)
        Me.btn_WBCinfo.Name = "btn_WBCinfo"
        Me.btn_WBCinfo.Size = New System.Drawing.Size(68, 23)
        Me.btn_WBCinfo.TabIndex = 74
        Me.btn_WBCinfo.Text = "WBC info"
        Me.btn_WBCinfo.UseVisualStyleBackColor = True
        Me.btn_WBCinfo.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(401, 205)
        Me.Controls.Add(Me.btn_WBCinfo)
        Me.Controls.Add(Me.btn_svc)
        Me.Controls.Add(Me.btn_ping)
        Me.Controls.Add(Me.lbl_WD_mode)
        Me.Controls.Add(Me.CB_topmost)
        Me.Controls.Add(Me.lbl_COMerror)
        Me.Controls.Add(Me.lbl_man_mode)
        Me.Controls.Add(Me.btn_man_mode)
        Me.Controls.Add(Me.lbl_success)
        Me.Controls.Add(Me.btn_shutdown)
        Me.Controls.Add(Me.btn_hello)
        Me.Controls.Add(Me.btn_connect)
        Me.Controls.Add(Me.btn_scanports)
        Me.Controls.Add(Me.portlist)
        Me.Controls.Add(Me.lbl_shutdown)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CyneNia WBC v1.8"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents btn_connect As System.Windows.Forms.Button
    Friend WithEvents btn_scanports As System.Windows.Forms.Button
    Friend WithEvents portlist As System.Windows.Forms.ListBox
    Friend WithEvents BgWorker_Radio As System.ComponentModel.BackgroundWorker
    Friend WithEvents btn_hello As Button
    Friend WithEvents btn_shutdown As Button
    Friend WithEvents lbl_success As Label
    Friend WithEvents lbl_shutdown As Label
    Friend WithEvents tmr_exit As Timer
    Friend WithEvents btn_man_mode As Button
    Friend WithEvents lbl_man_mode As Label
    Friend WithEvents tmr_send As Timer
    Friend WithEvents lbl_COMerror As Label
    Friend WithEvents CB_topmost As CheckBox
    Friend WithEvents tmr_wd As Timer
    Friend WithEvents tmr_pongVis As Timer
    Friend WithEvents lbl_WD_mode As Label
    Friend WithEvents btn_ping As Button
    Friend WithEvents btn_svc As Button
    Friend WithEvents btn_WBCinfo As Button
End Class
