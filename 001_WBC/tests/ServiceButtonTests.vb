Imports System.IO
Imports System.ServiceProcess

''' <summary>The service button, with the service-control stand-in that stubs/with-board.sh sets up.</summary>
Public Class ServiceButtonTests
    Implements IDisposable

    ''' <summary>
    ''' Read once at construction so Dispose can restore it after a test points it elsewhere.
    ''' </summary>
    Private ReadOnly services As String = Environment.GetEnvironmentVariable("SERVICES_DIR")

    Sub Dispose() Implements IDisposable.Dispose
        CloseForms()
        Environment.SetEnvironmentVariable("SERVICES_DIR", services)
        ' Stops the service if it still runs, and waits for it to end.
        Try
            Dim service As New ServiceController("WBCsvc")
            ' The service is stopped even when a test fails midway. The catch covers a service
            ' that isn't running or can't be found.
            service.Stop()
            PumpUntil(Function() service.Status = ServiceControllerStatus.Stopped, 10)
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>The service's event log entries after the first ones skipped, from the files that Mono writes.</summary>
    Private Function Logged(Optional skipped As Integer = 0) As String()
        ' The variable has the form "local:" followed by a folder, and the service's entries lie
        ' in its WBCsvcLog subfolder.
        Dim folder As String = Path.Combine(Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring("local:".Length), "WBCsvcLog")
        If Not Directory.Exists(folder) Then Return {}
        ' Files are named by number and sorted as integers, so 10 follows 9. Each entry is the
        ' file's last line with NUL characters trimmed.
        Return Directory.GetFiles(folder, "*.log").OrderBy(Function(f) CInt(Path.GetFileNameWithoutExtension(f))).Skip(skipped).
            Select(Function(f) File.ReadAllLines(f).LastOrDefault()?.Trim(ChrW(0))).ToArray()
    End Function

    <Fact>
    Sub StartsAndStopsTheServiceAndSwitchesAreIgnoredWhileItRuns()
        Dim form As Form1 = OpenForm("WBC USB Serial (COM5)")
        Dim button As Control = form.Controls("btn_svc")
        Assert.True(button.Visible)
        Assert.Equal("start WBCsvc", button.Text)
        ' Entries from earlier runs are counted first, so only this start's messages are checked.
        Dim before As Integer = Logged().Length
        Find(Of Button)(form, "btn_svc").PerformClick()
        Assert.Equal("stop WBCsvc", button.Text)
        ' While the service runs, the form disables connect.
        Assert.False(form.Controls("btn_connect").Enabled)
        Assert.True(PumpUntil(Function() Logged(before).Contains("COM port opened"), 10))

        Dim sent As Integer = Received().Length
        Using wbc As Process = StartWbc("hello")
            ' A WBC.exe started while the service runs must still be running after 10 seconds, and
            ' the board must get no hello.
            Assert.False(wbc.WaitForExit(10000))
            wbc.Kill()
        End Using
        Assert.DoesNotContain("hello", Received().Substring(sent))

        Find(Of Button)(form, "btn_svc").PerformClick()
        Assert.Equal("start WBCsvc", button.Text)
        Assert.True(PumpUntil(Function() Logged(before).Contains("Stopping WBCsvc"), 10))
    End Sub

    <Fact>
    Sub AStartThatFailsShowsTheErrorBoxAndKeepsTheButton()
        Dim form As Form1 = OpenForm("WBC USB Serial (COM5)")
        Dim service As New ServiceController("WBCsvc")
        ' The service is started first, so the form's own start fails. Dispose stops it afterward.
        service.Start()
        Assert.True(PumpUntil(Function() service.Status = ServiceControllerStatus.Running, 10))
        Dim shown As List(Of String) = CloseBox("Fehler!")
        Find(Of Button)(form, "btn_svc").PerformClick()
        Assert.Equal({"Fehler!"}, shown)
        Assert.Equal("start WBCsvc", form.Controls("btn_svc").Text)
        Assert.True(form.Controls("btn_connect").Enabled)
    End Sub

    <Fact>
    Sub IsHiddenWhenTheServiceIsNotInstalled()
        ' With SERVICES_DIR pointed at the temp folder, the form finds no WBCsvc and hides the
        ' button.
        Environment.SetEnvironmentVariable("SERVICES_DIR", Path.GetTempPath())
        Dim form As Form1 = OpenForm("WBC USB Serial (COM5)")
        Assert.False(form.Controls("btn_svc").Visible)
    End Sub
End Class
