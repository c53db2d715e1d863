Imports System.IO
Imports System.Threading

''' <summary>
''' Runs WBC as the program does, in the run folder of stubs/with-board.sh, beside the board
''' stand-in on COM5: Form1 in this process, or WBC.exe with a switch.
''' </summary>
Module Board
    ''' <summary>The run folder, where the board's port COM5 is; the test runner changes the working folder.</summary>
    Friend ReadOnly RunFolder As String = Path.GetDirectoryName(Environment.GetEnvironmentVariable("PNP_ENTITIES"))

    ''' <summary>Writes the PnP device names that the WMI stand-in lists.</summary>
    Sub SetDevices(ParamArray names() As String)
        Environment.CurrentDirectory = RunFolder
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllLines(file, names)
        Environment.SetEnvironmentVariable("PNP_ENTITIES", file)
    End Sub

    ''' <summary>Opens Form1 as Application.Run does, with the given PnP devices.</summary>
    Function OpenForm(ParamArray devices() As String) As Form1
        SetDevices(devices)
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim form As New Form1()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>Closes the open forms as a user does, which closes their ports.</summary>
    Sub CloseForms()
        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
            form.Close()
        Next
    End Sub

    Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls(name), T)
    End Function

    ''' <summary>Pumps the message loop until the condition holds or the seconds pass.</summary>
    Function PumpUntil(condition As Func(Of Boolean), seconds As Double) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not condition() AndAlso watch.Elapsed.TotalSeconds < seconds
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' Closes the next message box with this title when it shows; the returned list then holds
    ''' the title.
    ''' </summary>
    Function CloseBox(title As String) As List(Of String)
        Dim shown As New List(Of String)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If box.Text = title Then
                                           timer.Stop()
                                           shown.Add(box.Text)
                                           box.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Return shown
    End Function

    ''' <summary>Starts WBC.exe with a switch, as a user does.</summary>
    Function StartWbc(switch As String) As Process
        Dim start As New ProcessStartInfo("mono", """" & GetType(Form1).Assembly.Location & """ " & switch) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = RunFolder}
        start.EnvironmentVariables("PNP_ENTITIES") = Environment.GetEnvironmentVariable("PNP_ENTITIES")
        Return Process.Start(start)
    End Function

    ''' <summary>What the board stand-in has received so far.</summary>
    Function Received() As String
        Return IO.File.ReadAllText(Path.Combine(RunFolder, "board.log"))
    End Function
End Module
