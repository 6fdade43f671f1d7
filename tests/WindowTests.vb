Public Class WindowTests
    Implements IDisposable

    Private ReadOnly App As New Harness()

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Dispose()
    End Sub

    <Fact>
    Public Sub OpensWithTheWritersAndTheirTexts()
        Dim reader As String = Path.Combine(Harness.Devices, "drives", "D")
        Directory.CreateDirectory(reader)
        File.WriteAllText(Path.Combine(reader, "readonly"), "")
        Directory.CreateDirectory(Path.Combine(Harness.Devices, "drives", "F"))
        App.Open()
        Harness.WaitFor(Function() App.Form.Visible)
        Dim combo As ComboBox = App.Control("ComboBox1")
        Assert.Equal({"E:", "F:"}, combo.Items.Cast(Of String).Select(Function(item) item.Substring(0, 2)))
        Assert.Equal("You need about 1 blank DVD.", App.Control("Label1").Text)
        Assert.Equal("Insert a blank DVD and press Start.", App.Control("Label8").Text)
        Assert.True(App.Control("Button1").Enabled)
        Assert.Equal("MS IMAPI2", File.ReadAllText(Harness.SharedField("g_strMountHiddenPath_tmp") + "\BurnEngine.txt"))
        Assert.Equal("MS IMAPI2", Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\BRIVERIA\AI Recovery", "BurnEngine", Nothing))
    End Sub

    <Fact>
    Public Sub WithoutAWriterSaysSoAndDisablesStart()
        Directory.Delete(Path.Combine(Harness.Devices, "drives", "E"), True)
        App.Open()
        Assert.Equal("No DVD writer was found.", Harness.Answer())
        Harness.WaitFor(Function() App.Form.Visible)
        Assert.False(App.Control("Button1").Enabled)
    End Sub
End Class
