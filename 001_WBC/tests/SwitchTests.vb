''' <summary>WBC.exe started with a switch, against the board stand-in on COM5.</summary>
Public Class SwitchTests
    <Theory>
    <InlineData("hello", "yippy")>
    <InlineData("shutdown", "OK")>
    <InlineData("WBCoff", "manual")>
    <InlineData("WBCon", "auto")>
    Sub TheSwitchSendsItsCommandAndClosesAfterTheReply(switch As String, reply As String)
        SetDevices("WBC USB Serial (COM5)")
        Dim before As Integer = Received().Length
        Using wbc As Process = StartWbc(switch)
            Assert.True(wbc.WaitForExit(30000))
            Assert.Equal(reply, wbc.StandardOutput.ReadToEnd().Trim())
        End Using
        Assert.Equal("received: " & switch, Received().Substring(before).Trim())
    End Sub

    <Fact>
    Sub WatchdogModePingsAndStaysOpen()
        SetDevices("WBC USB Serial (COM5)")
        Using wbc As Process = StartWbc("WD")
            Try
                ' Watchdog mode must print "pong" within 15 seconds and still be running 8 seconds
                ' later. It never exits, so Finally kills it.
                Dim line As Task(Of String) = wbc.StandardOutput.ReadLineAsync()
                Assert.True(line.Wait(15000))
                Assert.Equal("pong", line.Result)
                Assert.False(wbc.WaitForExit(8000))
            Finally
                wbc.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Sub WithNoBoardItClosesByItself()
        ' With no devices listed, the process ends within 20 seconds and prints nothing.
        SetDevices()
        Using wbc As Process = StartWbc("hello")
            Assert.True(wbc.WaitForExit(20000))
            Assert.Equal("", wbc.StandardOutput.ReadToEnd())
        End Using
    End Sub
End Class
