''' <summary>
''' Checks the window's start-up state over the devices folder. Drive D carries a readonly marker,
''' so only E and F are counted as writers and listed in the combo. The burn engine defaults to MS
''' IMAPI2, written both to the temporary folder and to the registry. When E is removed there is no
''' writer at all, so a message box reports it and Start stays disabled.
''' </summary>
Public Class WindowTests
    Inherits Harness


    <Fact>
    Public Sub OpensWithTheWritersAndTheirTexts()
        Dim reader As String = Path.Combine(Devices, "drives", "D")
        Directory.CreateDirectory(reader)
        File.WriteAllText(Path.Combine(reader, "readonly"), "")
        Directory.CreateDirectory(Path.Combine(Devices, "drives", "F"))
        Open()
        WaitFor(Function() Form.Visible)
        Dim combo As ComboBox = Control("ComboBox1")
        Assert.Equal({"E:", "F:"}, combo.Items.Cast(Of String).Select(Function(item) item.Substring(0, 2)))
        Assert.Equal("You need about 1 blank DVD.", Control("Label1").Text)
        Assert.Equal("Insert a blank DVD and press Start.", Control("Label8").Text)
        Assert.True(Control("Button1").Enabled)
        Assert.Equal("MS IMAPI2", File.ReadAllText(SharedField("g_strMountHiddenPath_tmp") + "\BurnEngine.txt"))
        Assert.Equal("MS IMAPI2", Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\BRIVERIA\AI Recovery", "BurnEngine", Nothing))
    End Sub

    <Fact>
    Public Sub WithoutAWriterSaysSoAndDisablesStart()
        Directory.Delete(Path.Combine(Devices, "drives", "E"), True)
        Open()
        Assert.Equal("No DVD writer was found.", Answer())
        WaitFor(Function() Form.Visible)
        Assert.False(Control("Button1").Enabled)
    End Sub
End Class
