''' <summary>
''' Drives the whole Start run against the sample devices folder and then opens what was written to
''' check it. isoinfo pulls files out of a written ISO, and wimlib-imagex reads inside the boot
''' image. Writer choice follows drive letter order: the sample E and an added F are both writable,
''' so combo index 1 selects F. The tests also cover a missing recovery partition or model, a backup
''' split into many discs, and a written disc that gets rejected.
''' </summary>
Public Class PipelineTests
    Inherits Harness

    Private Const Made As String = "The recovery discs were made and verified."
    Private ReadOnly Disc As String = Path.Combine(Devices, "drives", "E", "disc")

    ''' <summary>Extracts a file from the ISO written onto a disc.</summary>
    Private Shared Function IsoFile(ByVal iso As String, ByVal name As String) As Byte()
        Return Output("isoinfo", "-R -i " + iso + " -x " + name)
    End Function

    ''' <summary>Runs the command and returns what it writes to its standard output.</summary>
    Private Shared Function Output(ByVal command As String, ByVal arguments As String) As Byte()
        Dim info As New ProcessStartInfo(command, arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using started As Process = Process.Start(info), bytes As New MemoryStream()
            ' Standard output is drained before WaitForExit, because a child that fills the pipe
            ' would otherwise block, and the wait would never end.
            started.StandardOutput.BaseStream.CopyTo(bytes)
            started.WaitForExit()
            Return bytes.ToArray()
        End Using
    End Function

    <Theory>
    <InlineData(False, "MS IMAPI2", "Sample Notebook", "Sample Notebook")>
    <InlineData(True, "Power2Go", "", "Sample Board")>
    Public Sub StartBurnsAndVerifiesTheDiscOnTheChosenWriter(ByVal power2Go As Boolean, ByVal engine As String, ByVal model As String, ByVal moduleName As String)
        ' The expected values pair up this way: with an empty model, the module name is expected
        ' as "Sample Board" rather than the empty model text.
        File.WriteAllText(Path.Combine(Devices, "dmi", "product_name"), model)
        If power2Go Then File.WriteAllText(Path.Combine(Devices, "Power2Go"), "")
        Dim chosen As String = Path.Combine(Devices, "drives", "F")
        Directory.CreateDirectory(chosen)
        ' An empty disc file has length 0, so IsMediaWritable returns 1 (blank) for F.
        File.WriteAllText(Path.Combine(chosen, "disc"), "")
        Open()
        OnUi(Form, Sub() CType(Control("ComboBox1"), ComboBox).SelectedIndex = 1)
        ClickStart()
        Assert.Equal(Made, Answer())
        WaitForEnd()
        Dim burned As String = Path.Combine(chosen, "out", "1")
        Assert.Equal(File.ReadAllBytes(Path.Combine(Devices, "disk0.img")), IsoFile(burned, "/BriveriaRdvd.img"))
        Assert.Equal(engine, Text.Encoding.ASCII.GetString(IsoFile(burned, "/BurnEngine.txt")))
        Dim bootImage As String = Path.Combine(Devices, "boot.wim")
        File.WriteAllBytes(bootImage, IsoFile(burned, "/sources/boot.wim"))
        Assert.Equal(moduleName, Text.Encoding.ASCII.GetString(Output("wimlib-imagex", "extract " + bootImage + " 1 /ghost/RDVD_NBModuleName.txt --to-stdout")))
        ' E's disc stays empty, which shows nothing was burned onto the writer that was not
        ' chosen.
        Assert.Equal(0, New FileInfo(Disc).Length)
        Assert.False(File.Exists(Path.Combine(Devices, "startup", "AIRecoveryRemind")))
        Assert.False(Directory.Exists(SharedField("g_strMountHiddenPath_tmp")))
    End Sub

    <Theory>
    <InlineData("disk0.part0/briveria.wim", "No recovery partition was found.")>
    <InlineData("dmi", "The computer model could not be read.")>
    Public Sub StartStopsWithTheMessageOfWhatIsMissing(ByVal missing As String, ByVal message As String)
        Dim gone As String = Path.Combine(Devices, missing)
        ' The missing item is a folder for "dmi" and a file for briveria.wim.
        If Directory.Exists(gone) Then Directory.Delete(gone, True) Else File.Delete(gone)
        Open()
        ClickStart()
        Assert.Equal(message, Answer().TrimEnd())
    End Sub

    <Fact>
    Public Sub BuildsADiscForEachPieceOfABackupOfTenPiecesOrMore()
        ' Pieces of 1 MiB: BriveriaRdvd.img, then .001 to .010 with the disk's last byte.
        Using disk As FileStream = File.OpenWrite(Path.Combine(Devices, "disk0.img"))
            disk.SetLength(10 * 1048576 + 1)
        End Using
        SetShared("g_iSplitImageSize", 1)
        ' With no disc in E, IsMediaWritable returns 0, so the run waits for a disc instead of
        ' burning, and the built ISOs stay in place to inspect.
        File.Delete(Disc)
        Open()
        ClickStart()
        ' The bar reaches 70 once the disc images are built.
        WaitFor(Function() CType(Control("ProgressBar1"), ProgressBar).Value >= 70)
        ' 10 MiB plus one byte in 1 MiB pieces gives 11 pieces and so 11 discs. Assert.Single
        ' checks that .010 on CD11 holds exactly the last byte.
        Dim lastDisc As String = SharedField("g_strMountHiddenPath_tmp").Replace("\", "/") + "/CD11.iso"
        Assert.Single(IsoFile(lastDisc, "/BriveriaRdvd.010"))
    End Sub

    <Fact>
    Public Sub WaitsForABlankDiscAndEjectsAWrittenOne()
        File.Delete(Disc)
        Open()
        ClickStart()
        WaitFor(Function() Control("Label8").Text = "Insert blank DVD 1.")
        ' A non-empty disc makes IsMediaWritable return -1, which brings up the "not blank" text.
        File.WriteAllText(Disc, "old data")
        WaitFor(Function() Control("Label8").Text = "This disc is not blank. Insert a blank DVD.")
        WaitFor(Function() Not File.Exists(Disc))
        ' The test expects the rejected disc's contents under out/1, so the burned one should
        ' appear as out/2.
        Assert.Equal("old data", File.ReadAllText(Path.Combine(Devices, "drives", "E", "out", "1")))
        File.WriteAllText(Disc, "")
        Assert.Equal(Made, Answer())
        Assert.True(File.Exists(Path.Combine(Devices, "drives", "E", "out", "2")))
    End Sub
End Class
