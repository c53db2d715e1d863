Public Class ScanPortsTests
    Implements IDisposable

    Sub Dispose() Implements IDisposable.Dispose
        CloseForms()
    End Sub

    <Fact>
    Sub ListsNoneAndTheWbcDevicesAndSelectsTheFirstWbcEntry()
        Dim form As Form1 = OpenForm()
        Dim portlist As ListBox = Find(Of ListBox)(form, "portlist")
        Assert.Equal({"none"}, portlist.Items.Cast(Of String)())

        SetDevices("WBC USB Serial (COM5)", "USB Serial Port (COM3)", "WBC Bootloader (COM9)")
        Find(Of Button)(form, "btn_scanports").PerformClick()
        Assert.Equal({"none", "WBC USB Serial (COM5)", "WBC Bootloader (COM9)"}, portlist.Items.Cast(Of String)())
        Assert.Equal("WBC USB Serial (COM5)", portlist.SelectedItem)
    End Sub
End Class
