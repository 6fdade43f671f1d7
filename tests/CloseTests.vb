Imports System.Reflection
Imports System.Threading

Public Class CloseTests
    Inherits Harness


    <Fact>
    Public Sub ClosingDuringARunAsksThenGoesOnOrStops()
        ' With no disc file the writer reports no disc, so the run stays at the prompt for a blank
        ' DVD and is still going when the window is closed.
        File.Delete(Path.Combine(Devices, "drives", "E", "disc"))
        Open()
        ClickStart()
        WaitFor(Function() Control("Label8").Text = "Insert blank DVD 1.")
        Close()
        Assert.Equal("Recovery discs are being made. Stop and close?", Answer(DialogResult.Cancel))
        ' After Cancel, the pause gives a wrongly stopped run time to hide the form or end the
        ' start thread.
        Thread.Sleep(3500)
        Assert.True(Form.Visible)
        Assert.True(CType(SharedField("g_StartThread"), Thread).IsAlive)
        Close()
        Assert.Equal("Recovery discs are being made. Stop and close?", Answer(DialogResult.OK))
        WaitForEnd()
        Assert.False(CType(SharedField("g_StartThread"), Thread).IsAlive)
        ' Stopping also removes the folder that g_strMountHiddenPath_tmp names.
        Assert.False(Directory.Exists(SharedField("g_strMountHiddenPath_tmp")))
    End Sub

    ''' <summary>
    ''' WndProc is not public, so it is called by reflection on the form's own thread. The percent
    ''' travels in lParam.
    ''' </summary>
    Private Sub Send(ByVal msg As Integer, ByVal lParam As Integer)
        Dim m As Message = Message.Create(Form.Handle, msg, IntPtr.Zero, New IntPtr(lParam))
        Dim wndProc As MethodInfo = GetType(Form1).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        OnUi(Form, Sub() wndProc.Invoke(Form, New Object() {m}))
    End Sub

    <Theory>
    <InlineData(1, 1, 60, "Burning disc 1  61%", 90)>
    <InlineData(3, 2, 50, "Burning disc 2  51%", 85)>
    Public Sub BurnerProgressShowsThePercentAndMovesTheBar(ByVal discs As Integer, ByVal index As Integer, ByVal percent As Integer, ByVal text As String, ByVal bar As Integer)
        Open()
        ' The text and the bar depend on the disc count and index. With 1 of 1 at 60, the label
        ' shows 61% and the bar 90; with 2 of 3 at 50, they show 51% and 85.
        SetShared("g_iISOFileCount", discs)
        SetShared("g_iISOIndex", index)
        Send(&H401, percent)
        Assert.Equal(text, Control("Label8").Text)
        Assert.Equal(bar, CType(Control("ProgressBar1"), ProgressBar).Value)
    End Sub

    <Fact>
    Public Sub BurnerFailureMarksTheBurnFailed()
        Open()
        Send(&H402, 0)
        Assert.False(SharedField("g_bBurnSuccess"))
    End Sub
End Class
