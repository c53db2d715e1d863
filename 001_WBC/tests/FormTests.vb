''' <summary>Form1 without a board: the port list and the window.</summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it after, so no form stays open into
    ''' the next test.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        CloseForms()
    End Sub

    <Fact>
    Sub ListsNoneAndTheWbcDevicesAndSelectsTheFirstWbcEntry()
        Dim form As Form1 = OpenForm()
        Dim portlist As ListBox = Find(Of ListBox)(form, "portlist")
        ' With no devices listed, "none" is the only entry.
        Assert.Equal({"none"}, portlist.Items.Cast(Of String)())

        ' SetDevices points PNP_ENTITIES at a new file, and the scan rereads it. The entry without
        ' WBC is dropped, and the first WBC entry after "none" is selected.
        SetDevices("WBC USB Serial (COM5)", "USB Serial Port (COM3)", "WBC Bootloader (COM9)")
        Find(Of Button)(form, "btn_scanports").PerformClick()
        Assert.Equal({"none", "WBC USB Serial (COM5)", "WBC Bootloader (COM9)"}, portlist.Items.Cast(Of String)())
        Assert.Equal("WBC USB Serial (COM5)", portlist.SelectedItem)
    End Sub

    <Fact>
    Sub TopmostKeepsTheWindowOnTop()
        Dim form As Form1 = OpenForm()
        Find(Of CheckBox)(form, "CB_topmost").Checked = True
        Assert.True(form.TopMost)
        Find(Of CheckBox)(form, "CB_topmost").Checked = False
        Assert.False(form.TopMost)
    End Sub
End Class
