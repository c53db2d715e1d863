Imports System.IO

''' <summary>The buttons against the board stand-in on COM5.</summary>
Public Class BoardButtonTests
    Implements IDisposable

    Sub Dispose() Implements IDisposable.Dispose
        CloseForms()
    End Sub

    ''' <summary>
    ''' Opens the form with the one given device and clicks connect. The button text turning to
    ''' "disconnect" shows the port opened, so every test that goes on past this call has a live
    ''' connection.
    ''' </summary>
    Private Function Connect(Optional device As String = "WBC USB Serial (COM5)") As Form1
        Dim form As Form1 = OpenForm(device)
        Find(Of Button)(form, "btn_connect").PerformClick()
        Assert.Equal("disconnect", form.Controls("btn_connect").Text)
        Return form
    End Function

    ''' <summary>Clicks the button; true once the board received the command and the form shows the reply.</summary>
    Private Function Send(form As Form1, button As String, command As String, shown As Func(Of Boolean)) As Boolean
        ' The board log keeps every earlier test's commands, so its length is taken before the
        ' click and only the text after it is searched. For example, with 40 characters logged,
        ' Substring(40) holds just what this click sent.
        Dim before As Integer = Received().Length
        Find(Of Button)(form, button).PerformClick()
        ' Both the form's condition and the board's "received: " line must hold within 5 seconds.
        ' For the ping button that line is "received: ping?".
        Return PumpUntil(Function() shown() AndAlso Received().Substring(before).Contains("received: " & command), 5)
    End Function

    <Fact>
    Sub ConnectShowsTheCommandsAndDisconnectHidesThem()
        Dim form As Form1 = Connect()
        ' These five buttons show only while a connection is open, and a second click on connect
        ' hides them all again.
        Dim commands() As String = {"btn_hello", "btn_shutdown", "btn_ping", "btn_man_mode", "btn_WBCinfo"}
        Assert.All(commands, Sub(name) Assert.True(form.Controls(name).Visible))
        Find(Of Button)(form, "btn_connect").PerformClick()
        Assert.Equal("connect", form.Controls("btn_connect").Text)
        Assert.All(commands, Sub(name) Assert.False(form.Controls(name).Visible))
    End Sub

    <Fact>
    Sub APortThatWontOpenShowsTheErrorBox()
        Dim form As Form1 = OpenForm("WBC USB Serial (COM7)")
        ' The timer is armed before the click because a message box is modal. PerformClick only
        ' returns once the box is closed, and the timer closes it from the box's own message loop.
        Dim shown As List(Of String) = CloseBox("Fehler!")
        Find(Of Button)(form, "btn_connect").PerformClick()
        ' The list holds the title exactly once, so the box appeared once and the button stayed at
        ' "connect".
        Assert.Equal({"Fehler!"}, shown)
        Assert.Equal("connect", form.Controls("btn_connect").Text)
    End Sub

    <Fact>
    Sub HelloShowsSuccessAndDisconnects()
        Dim form As Form1 = Connect()
        Assert.True(Send(form, "btn_hello", "hello", Function() form.Controls("lbl_success").Visible))
        ' After the reply the form has disconnected by itself.
        Assert.Equal("connect", form.Controls("btn_connect").Text)
    End Sub

    <Fact>
    Sub ShutdownShowsShutdownStartedAndDisconnects()
        Dim form As Form1 = Connect()
        Assert.True(Send(form, "btn_shutdown", "shutdown", Function() form.Controls("lbl_shutdown").Visible))
        Assert.Equal("Shutdown started!", form.Controls("lbl_shutdown").Text)
        Assert.Equal("connect", form.Controls("btn_connect").Text)
    End Sub

    <Fact>
    Sub PingShowsPong()
        Dim form As Form1 = Connect()
        Assert.True(Send(form, "btn_ping", "ping?", Function() form.Controls("lbl_success").Visible))
        ' Ping shares the success label. It first reads "Pong!", then within 10 seconds it hides
        ' and its text goes back to "Success!".
        Assert.Equal("Pong!", form.Controls("lbl_success").Text)
        Assert.True(PumpUntil(Function() Not form.Controls("lbl_success").Visible, 10))
        Assert.Equal("Success!", form.Controls("lbl_success").Text)
    End Sub

    <Fact>
    Sub ManualOnShowsManualModeAndManualOffHidesIt()
        Dim form As Form1 = Connect()
        Dim label As Control = form.Controls("lbl_man_mode")
        ' The mode button toggles. The first click sends WBCoff, shows the label and renames the
        ' button. The second click sends WBCon and hides the label, and its own log offset keeps
        ' the first command from matching.
        Assert.True(Send(form, "btn_man_mode", "WBCoff", Function() label.Visible))
        Assert.Equal("manual off", form.Controls("btn_man_mode").Text)
        Assert.True(Send(form, "btn_man_mode", "WBCon", Function() Not label.Visible))
    End Sub

    <Fact>
    Sub WbcInfoShowsTheVersionBox()
        Dim form As Form1 = Connect()
        Dim shown As List(Of String) = CloseBox("WBC hw/fw info")
        ' The count of closed version boxes is used as the form's reply condition.
        Assert.True(Send(form, "btn_WBCinfo", "ver", Function() shown.Count = 1))
    End Sub

    <Fact>
    Sub AnEmptyLineBeforeTheReplyIsPassedOver()
        ' The reply starts with a bare line feed, so the form meets an empty line before "yippy".
        File.WriteAllText(Path.Combine(RunFolder, "reply.txt"), vbLf & "yippy" & vbCrLf)
        ' Deleting an old COM8 link makes the wait below wait for this socat's new one.
        File.Delete(Path.Combine(RunFolder, "COM8"))
        ' socat links a raw pseudo-terminal to COM8. The shell reads and drops 5 bytes, the length
        ' of "hello", then writes the reply and sleeps so the port stays open.
        Using board As Process = Process.Start(New ProcessStartInfo("socat", "PTY,link=COM8,rawer ""SYSTEM:head -c 5 >/dev/null; cat reply.txt; sleep 20""") With {
            .UseShellExecute = False, .WorkingDirectory = RunFolder})
            PumpUntil(Function() File.Exists(Path.Combine(RunFolder, "COM8")), 5)
            Try
                Dim form As Form1 = Connect("WBC USB Serial (COM8)")
                Find(Of Button)(form, "btn_hello").PerformClick()
                Assert.True(PumpUntil(Function() form.Controls("lbl_success").Visible, 5))
            Finally
                ' The kill sits in Finally so the sleeping socat ends even when an assert fails.
                board.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Sub NoReplyWritesFourTimesThenShowsComError()
        Dim written As String = Path.Combine(RunFolder, "silent.log")
        File.Delete(Path.Combine(RunFolder, "COM6"))
        ' With -u, data flows only from the port into silent.log, so the form's writes are kept
        ' and no reply ever comes back.
        Using silent As Process = Process.Start(New ProcessStartInfo("socat", "-u PTY,link=COM6,rawer CREATE:silent.log") With {
            .UseShellExecute = False, .WorkingDirectory = RunFolder})
            PumpUntil(Function() File.Exists(Path.Combine(RunFolder, "COM6")), 5)
            Try
                Dim form As Form1 = Connect("WBC USB Serial (COM6)")
                Find(Of Button)(form, "btn_ping").PerformClick()
                Assert.True(PumpUntil(Function() form.Controls("lbl_COMerror").Visible, 8))
                ' The file must read "ping?ping?ping?ping?", four writes with nothing else between
                ' them, before the error label showed.
                Assert.Equal(String.Concat(Enumerable.Repeat("ping?", 4)), File.ReadAllText(written))
            Finally
                silent.Kill()
            End Try
        End Using
    End Sub
End Class
