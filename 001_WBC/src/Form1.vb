' Runs a Windows Forms control panel that talks to a serial device over a COM port and can start
' or stop the WBCsvc Windows service. At load it finds the device through WMI, reads one optional
' command-line word, and in that scripted mode sends one command and then closes itself. Outgoing
' commands are resent on each tmr_send tick until a reply is seen. Incoming bytes travel from the
' SerialPort event thread into a locked byte list. The background worker cuts that list into
' LF-terminated lines and hands each line to the UI thread, where it sets the acknowledgement
' flags that send_string checks.
Imports System.Text
Imports System.ComponentModel
Imports System.Threading
Imports System.ServiceProcess
Imports System.Management

Public Class Form1

    ''' <summary>
    ''' Scripted mode taken from the command line: 0 none, 1 "hello", 2 "WD", 3 "shutdown", 4
    ''' "WBCoff", 5 "WBCon".
    ''' </summary>
    Dim do_what As Integer = 0
    ''' <summary>
    ''' Receive buffer. DataReceived appends to it and the worker loop removes from it, so every
    ''' access goes through dataLock.
    ''' </summary>
    Dim dataByts As New List(Of Byte)
    Dim dataLock As New Object
    ''' <summary>
    ''' Signalled after each append, so the worker waits here instead of polling while the buffer
    ''' has no complete line.
    ''' </summary>
    Dim dataAvailable As New AutoResetEvent(False)
    Const LF As Byte = 10
    Dim reply_msg As Integer = 0, comport As String = String.Empty, snd_str As String = String.Empty
    ''' <summary>
    ''' snd_ack is set to 1 by ProgressChanged when a known reply arrives; snd_cntr counts writes of
    ''' snd_str for the current command.
    ''' </summary>
    Dim snd_cntr As Integer = 0, snd_ack As Integer = 0, fw_reply As String = ""
    Dim scWBCsvc As New ServiceController("WBCsvc")

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        scanports()

        Dim args() As String = Environment.GetCommandLineArgs

        ' Only exactly one argument counts; an unknown word leaves do_what at 0, which means
        ' interactive use.
        If args.Count = 2 Then
            If args(1) = "WD" Then
                do_what = 2
            ElseIf args(1) = "shutdown" Then
                do_what = 3
            ElseIf args(1) = "hello" Then
                do_what = 1
            ElseIf args(1) = "WBCoff" Then
                do_what = 4
            ElseIf args(1) = "WBCon" Then
                do_what = 5
            End If
        End If

        BgWorker_Radio.WorkerReportsProgress = True
        BgWorker_Radio.WorkerSupportsCancellation = True
        ' The reader loop starts before any port is opened, so it simply waits until bytes arrive.
        BgWorker_Radio.RunWorkerAsync()

        Dim svc_m As Integer = 2
        Try
            ' Reading Status throws if the service is not installed or cannot be queried; svc_m =
            ' 0 then hides the service button.
            If scWBCsvc.Status = ServiceControllerStatus.Running Then
                btn_svc.Text = "stop WBCsvc"
                btn_connect.Enabled = False
            Else
                btn_svc.Text = "start WBCsvc"
            End If
        Catch Ex As Exception
            svc_m = 0
        End Try
        If svc_m = 0 Then
            btn_svc.Hide()
        End If

        If do_what > 0 Then
            ' The button text set above stands for the service state; scripted commands are sent
            ' only when it does not say the service is running.
            If btn_svc.Text.Contains("start") Then
                If do_what <> 2 Then
                    CB_topmost.Enabled = False
                End If
                WindowState = FormWindowState.Minimized
                ' Count 1 means the list holds only the "none" entry that scanports always adds,
                ' so no device was found.
                If portlist.Items.Count = 1 Then
                    lbl_shutdown.Text = "No WBC found! Exiting."
                    lbl_shutdown.Visible = True
                    tmr_exit.Start()
                ElseIf Not comport = "" Then
                    With SerialPort1
                        .PortName = comport
                        .Encoding = Encoding.GetEncoding(28591)
                        .Parity = IO.Ports.Parity.None
                        .StopBits = IO.Ports.StopBits.One
                        .DataBits = 8
                        .BaudRate = 115200
                    End With
                    Try
                        SerialPort1.Open()
                        ' Blocks the UI thread for one second after opening, before any command is
                        ' queued.
                        Thread.Sleep(1000)
                        btn_connect.Text = "disconnect"
                        btn_hello.Visible = True
                        btn_WBCinfo.Visible = True
                        btn_shutdown.Visible = True
                        btn_ping.Visible = True
                        btn_man_mode.Visible = True
                        portlist.Enabled = False
                        btn_scanports.Enabled = False
                    Catch ex As Exception
                        btn_connect.Text = "connect"
                        btn_hello.Visible = False
                        btn_WBCinfo.Visible = False
                        btn_shutdown.Visible = False
                        btn_ping.Visible = False
                        btn_man_mode.Visible = False
                        lbl_COMerror.Visible = True
                        portlist.Enabled = True
                        btn_scanports.Enabled = True
                        ' In scripted mode a failed open still leads to the delayed exit.
                        tmr_exit.Start()
                    End Try
                End If
            Else
                MessageBox.Show("WBCsvc is running, start arguments don't have an effect.",
                                "Start arguments ignored!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If

        ' Starts the command chosen by do_what. Only WD mode also starts tmr_wd, which repeats the
        ' ping.
        If SerialPort1.IsOpen Then
            If do_what = 1 Then
                connect_hello()
            ElseIf do_what = 2 Then
                lbl_WD_mode.Visible = True
                tmr_wd.Start()
                connect_wd()
            ElseIf do_what = 3 Then
                connect_shutdown()
            ElseIf do_what = 4 Then
                connect_manual_on()
            ElseIf do_what = 5 Then
                connect_manual_off()
            End If
        End If


    End Sub
    Private Sub scanports() Handles btn_scanports.Click
        portlist.Items.Clear()
        ' "none" sits at index 0, so every found device gets an index of 1 or more.
        portlist.Items.Add("none")

        ' LIKE 'WBC%(COM%' matches device names that begin with "WBC" and contain "(COM" later on.
        Dim win32usb As New ManagementObjectSearcher("root\cimv2", "SELECT * FROM Win32_PnPEntity WHERE Name LIKE 'WBC%(COM%'")
        Dim devices As ManagementObjectCollection
        Dim portindex As Integer
        devices = win32usb.Get
        If devices.Count > 0 Then
            For Each device As ManagementObject In devices
                portlist.Items.Add(CStr(device.Properties("Name").Value))
                If CStr(device.Properties("Name").Value).StartsWith("WBC USB") Then
                    ' "WBC USB (COM5)" split at "(" gives "COM5)", and removing ")" leaves "COM5".
                    ' With several matches, the last one listed wins.
                    comport = CStr(device.Properties("Name").Value).Split("(")(1).Replace(")", "")
                End If
            Next
            ' Selects the first entry starting with "WBC "; this is separate from comport, which
            ' is the port connect_manual actually opens.
            portindex = portlist.FindString("WBC ", 0)
            If (portindex <> ListBox.NoMatches) Then
                portlist.SetSelected(portindex, True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs on each tmr_send tick. Without an ack it writes snd_str again, up to 4 writes (snd_cntr
    ''' 1..4), and the fifth tick gives up. The string is written with no terminator added.
    ''' </summary>
    Private Sub send_string() Handles tmr_send.Tick

        If snd_ack = 0 Then
            If snd_cntr < 4 Then
                snd_cntr += 1
                SerialPort1.Write(snd_str)
            Else
                tmr_send.Stop()
                lbl_COMerror.Visible = True
                snd_str = ""
                ' On a timeout, scripted runs close themselves, except watchdog mode, which keeps
                ' running for the next tmr_wd ping.
                If do_what > 0 And do_what <> 2 Then
                    tmr_exit.Start()
                End If
            End If
        Else
            ' An ack arrived: reply_msg, set by ProgressChanged, picks which result to show.
            tmr_send.Stop()
            snd_str = ""
            If reply_msg = 1 Then
                lbl_success.Visible = True

                ' While connected, the button text is "disconnect", so this click closes the port
                ' after a hello or shutdown reply.
                btn_connect.PerformClick()
                If do_what > 0 Then
                    tmr_exit.Start()
                End If
            ElseIf reply_msg = 2 Then
                lbl_shutdown.Visible = True
                btn_connect.PerformClick()
                If do_what > 0 Then
                    tmr_exit.Start()
                End If
            ElseIf reply_msg = 3 Then
                lbl_man_mode.Visible = True

                If do_what > 0 Then
                    tmr_exit.Start()
                End If
            ElseIf reply_msg = 4 Then
                lbl_man_mode.Visible = False

                If do_what > 0 Then
                    tmr_exit.Start()
                End If
            ElseIf reply_msg = 5 Then
                lbl_success.Text = "Pong!"
                lbl_success.Visible = True
                tmr_pongVis.Start()
            ElseIf reply_msg = 6 Then
                ' fw_reply is cleared after it is shown, so a later ack without a new version line
                ' shows no box.
                If Not fw_reply = "" Then
                    MessageBox.Show(fw_reply, "WBC hw/fw info", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    fw_reply = ""
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' The connect_* helpers only queue a command when the port is open. Each resets the counter
    ''' and ack so that send_string starts a fresh retry cycle.
    ''' </summary>
    Private Sub connect_hello()
        If SerialPort1.IsOpen Then
            snd_cntr = 0
            snd_ack = 0
            snd_str = "hello"
            tmr_send.Start()
        End If
    End Sub
    Private Sub connect_wd()
        If SerialPort1.IsOpen Then
            snd_cntr = 0
            snd_ack = 0
            snd_str = "ping?"
            tmr_send.Start()
        End If
    End Sub
    Private Sub connect_shutdown()
        If SerialPort1.IsOpen Then
            snd_cntr = 0
            snd_ack = 0
            snd_str = "shutdown"
            tmr_send.Start()
        End If
    End Sub
    Private Sub connect_manual_on()
        If SerialPort1.IsOpen Then
            snd_cntr = 0
            snd_ack = 0
            ' Queues "WBCoff" even though the name says on; do_what 4 ("WBCoff") reaches this
            ' helper.
            snd_str = "WBCoff"
            tmr_send.Start()
        End If
    End Sub
    Private Sub connect_manual_off()
        If SerialPort1.IsOpen Then
            snd_cntr = 0
            snd_ack = 0
            snd_str = "WBCon"
            tmr_send.Start()
        End If
    End Sub
    Private Sub connect_manual()

        ' Opens only when scanports listed at least one device beyond "none", using comport as
        ' found by the last scan.
        If portlist.Items.Count > 1 Then
            With SerialPort1
                .PortName = comport
                ' Code page 28591 is ISO-8859-1, a one-byte-per-char mapping, matching the
                ' decoding in the worker loop.
                .Encoding = Encoding.GetEncoding(28591)
                .Parity = IO.Ports.Parity.None
                .StopBits = IO.Ports.StopBits.One
                .DataBits = 8
                .BaudRate = 115200
            End With
            Try
                SerialPort1.Open()
                btn_connect.Text = "disconnect"
                btn_hello.Visible = True
                btn_WBCinfo.Visible = True
                btn_shutdown.Visible = True
                btn_ping.Visible = True
                btn_man_mode.Visible = True
                portlist.Enabled = False
                btn_scanports.Enabled = False
            Catch ex As Exception
                MessageBox.Show(ex.Message & Environment.NewLine, "Fehler!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                btn_connect.Text = "connect"
                btn_hello.Visible = False
                btn_WBCinfo.Visible = False
                btn_shutdown.Visible = False
                btn_ping.Visible = False
                btn_man_mode.Visible = False
                lbl_COMerror.Visible = False
                lbl_man_mode.Visible = False
                lbl_shutdown.Visible = False
                lbl_success.Visible = False
                portlist.Enabled = True
                btn_scanports.Enabled = True
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Raised on a thread other than the UI thread, so it touches only the locked buffer and the
    ''' event, never controls.
    ''' </summary>
    Private Sub SerialPort1_DataReceived(sender As Object, e As IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
        Dim n As Integer = SerialPort1.BytesToRead
        If n > 0 Then
            Dim btemp(n - 1) As Byte
            Try
                n = SerialPort1.Read(btemp, 0, btemp.Length)
                ' Read can return fewer bytes than BytesToRead reported; trimming keeps unread
                ' zero bytes out of the buffer.
                If n < btemp.Length Then
                    Array.Resize(btemp, n)
                End If
                Monitor.Enter(dataLock)
                dataByts.AddRange(btemp)
                Monitor.Exit(dataLock)
                dataAvailable.Set()
            Catch ex As Exception
            End Try
        End If
    End Sub
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As DoWorkEventArgs) Handles BgWorker_Radio.DoWork
        While True
            If BgWorker_Radio.CancellationPending Then
                Exit While
            Else
                Monitor.Enter(dataLock)
                ' The lock is released between finding the LF and cutting the line. That is sound
                ' because only this loop removes bytes and the other thread only appends, so idx
                ' stays valid.
                Dim idx As Integer = dataByts.IndexOf(LF)
                Monitor.Exit(dataLock)
                If (idx >= 0) Then
                    Dim ret As String
                    SyncLock dataLock
                        ' Code page 28591 maps each byte to one char. The count is idx - 1, so the
                        ' byte just before the LF is left out of the string; an empty line gives "".
                        ret = New String(Encoding.GetEncoding(28591).GetChars(dataByts.ToArray, 0, Math.Max(idx - 1, 0)))
                        ' Removes the line together with its LF. Example: bytes "pong\r\n" give
                        ' idx 5, the string "pong", and 6 bytes removed.
                        dataByts.RemoveRange(0, idx + 1)
                    End SyncLock
                    ' ReportProgress carries the line as UserState to ProgressChanged, which
                    ' BackgroundWorker raises on the UI thread, so the send state is only changed
                    ' there.
                    BgWorker_Radio.ReportProgress(1, ret)
                Else
                    dataAvailable.WaitOne()
                End If
            End If
        End While
    End Sub
    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BgWorker_Radio.ProgressChanged
        Dim str As String = CType(e.UserState, String)
        Console.WriteLine(str)
        ' reply_msg is reset for every line, but snd_ack is never cleared here. An unknown line
        ' after an ack leaves snd_ack at 1 with reply_msg 0, so send_string stops without showing
        ' anything.
        reply_msg = 0
        If str.StartsWith("yippy") Then
            snd_ack = 1
            reply_msg = 1
        ElseIf str.StartsWith("OK") Then
            snd_ack = 1
            reply_msg = 2
        ElseIf str.StartsWith("manual") Then
            snd_ack = 1
            reply_msg = 3
        ElseIf str.StartsWith("auto") Then
            snd_ack = 1
            reply_msg = 4
        ElseIf str.StartsWith("pong") Then
            snd_ack = 1
            reply_msg = 5

        ElseIf str.StartsWith("CyneNia WBC") Then
            snd_ack = 1
            reply_msg = 6
            fw_reply = str
        End If
    End Sub
    Private Sub timer_exit() Handles tmr_exit.Tick
        ' Stopped first so the tick cannot fire again during the three-second pause, which leaves
        ' any shown label visible before the form closes.
        tmr_exit.Stop()
        Thread.Sleep(3000)
        If SerialPort1.IsOpen Then
            SerialPort1.Close()
        End If
        Close()
    End Sub
    Private Sub btn_connect_Click(sender As Object, e As EventArgs) Handles btn_connect.Click
        ' With "none" selected the click does nothing in either direction.
        If Not (portlist.SelectedItem = "none") Then
            If btn_connect.Text = "disconnect" Then
                SerialPort1.Close()
                btn_connect.Text = "connect"
                btn_hello.Visible = False
                btn_WBCinfo.Visible = False
                btn_shutdown.Visible = False
                btn_ping.Visible = False
                btn_man_mode.Visible = False
                portlist.Enabled = True
                btn_scanports.Enabled = True
                btn_svc.Enabled = True
            Else
                lbl_shutdown.Visible = False
                lbl_success.Visible = False
                lbl_man_mode.Visible = False
                lbl_COMerror.Visible = False
                ' The service button stays disabled while a direct connection is in use or being
                ' tried.
                btn_svc.Enabled = False
                connect_manual()
            End If
        End If
    End Sub
    Private Sub btn_hello_Click(sender As Object, e As EventArgs) Handles btn_hello.Click
        snd_cntr = 0
        snd_ack = 0
        snd_str = "hello"
        tmr_send.Start()
    End Sub
    Private Sub btn_shutdown_Click(sender As Object, e As EventArgs) Handles btn_shutdown.Click
        snd_cntr = 0
        snd_ack = 0
        snd_str = "shutdown"
        tmr_send.Start()
    End Sub
    Private Sub btn_man_mode_Click(sender As Object, e As EventArgs) Handles btn_man_mode.Click
        snd_cntr = 0
        snd_ack = 0
        ' The text works as the toggle state: "manual on" sends "WBCoff" and turns the text to
        ' "manual off".
        If btn_man_mode.Text = "manual on" Then
            btn_man_mode.Text = "manual off"
            snd_str = "WBCoff"
            tmr_send.Start()
        Else
            btn_man_mode.Text = "manual on"
            snd_str = "WBCon"
            tmr_send.Start()
        End If
    End Sub
    Private Sub btn_ping_Click(sender As Object, e As EventArgs) Handles btn_ping.Click
        snd_cntr = 0
        snd_ack = 0
        snd_str = "ping?"
        tmr_send.Start()
    End Sub
    Private Sub btn_WBCinfo_Click(sender As Object, e As EventArgs) Handles btn_WBCinfo.Click
        snd_cntr = 0
        snd_ack = 0
        snd_str = "ver"
        tmr_send.Start()
    End Sub
    Private Sub btn_svc_Click(sender As Object, e As EventArgs) Handles btn_svc.Click
        ' Without admin rights, or when the service can't change state, the call throws and the
        ' button stays as it was.
        Try
            If btn_svc.Text.Contains("start") Then
                scWBCsvc.Start()
                btn_svc.Text = "stop WBCsvc"
                btn_connect.Enabled = False
            Else
                scWBCsvc.Stop()
                btn_svc.Text = "start WBCsvc"
                ' Direct connecting is allowed only when the service has been stopped from here;
                ' starting it disables the connect button.
                btn_connect.Enabled = True
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine, "Fehler!", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' In watchdog mode each tick starts a new ping cycle, resetting the retry counter even if the
    ''' last cycle had not finished.
    ''' </summary>
    Private Sub tmr_wd_Tick(sender As Object, e As EventArgs) Handles tmr_wd.Tick
        connect_wd()
    End Sub
    Private Sub tmr_pongVis_Tick(sender As Object, e As EventArgs) Handles tmr_pongVis.Tick
        tmr_pongVis.Stop()
        lbl_success.Visible = False
        ' Restores the default text, because the pong reply reuses the success label.
        lbl_success.Text = "Success!"
    End Sub
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If SerialPort1.IsOpen Then
            SerialPort1.Close()
        End If
    End Sub
    Private Sub CB_topmost_CheckedChanged(sender As Object, e As EventArgs) Handles CB_topmost.CheckedChanged
        ' Topmost is honoured only in interactive and watchdog modes; other scripted modes disable
        ' the checkbox at load.
        If do_what < 1 Or do_what = 2 Then
            If CB_topmost.Checked Then
                TopMost = True
            Else
                TopMost = False
            End If
        End If
    End Sub

End Class
