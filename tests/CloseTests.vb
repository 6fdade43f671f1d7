Imports System.Reflection
Imports System.Threading

Public Class CloseTests
    Implements IDisposable

    Private ReadOnly App As New Harness()

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Dispose()
    End Sub

    <Fact>
    Public Sub ClosingDuringARunAsksThenGoesOnOrStops()
        File.Delete(Path.Combine(Harness.Devices, "drives", "E", "disc"))
        App.Open()
        App.ClickStart()
        Harness.WaitFor(Function() App.Control("Label8").Text = "Insert blank DVD 1.")
        App.Close()
        Assert.Equal("Recovery discs are being made. Stop and close?", Harness.Answer(DialogResult.Cancel))
        Thread.Sleep(3500)
        Assert.True(App.Form.Visible)
        Assert.True(CType(Harness.SharedField("g_StartThread"), Thread).IsAlive)
        App.Close()
        Assert.Equal("Recovery discs are being made. Stop and close?", Harness.Answer(DialogResult.OK))
        App.WaitForEnd()
        Assert.False(CType(Harness.SharedField("g_StartThread"), Thread).IsAlive)
        Assert.False(Directory.Exists(Harness.SharedField("g_strMountHiddenPath_tmp")))
    End Sub

    Private Sub Send(ByVal msg As Integer, ByVal lParam As Integer)
        Dim m As Message = Message.Create(App.Form.Handle, msg, IntPtr.Zero, New IntPtr(lParam))
        Dim wndProc As MethodInfo = GetType(Form1).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        App.Form.Invoke(New MethodInvoker(Sub() wndProc.Invoke(App.Form, New Object() {m})))
    End Sub

    Private Shared Sub SetShared(ByVal name As String, ByVal value As Object)
        GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub

    <Theory>
    <InlineData(1, 1, 60, "Burning disc 1  61%", 90)>
    <InlineData(3, 2, 50, "Burning disc 2  51%", 85)>
    Public Sub BurnerProgressShowsThePercentAndMovesTheBar(ByVal discs As Integer, ByVal index As Integer, ByVal percent As Integer, ByVal text As String, ByVal bar As Integer)
        App.Open()
        SetShared("g_iISOFileCount", discs)
        SetShared("g_iISOIndex", index)
        Send(&H401, percent)
        Assert.Equal(text, App.Control("Label8").Text)
        Assert.Equal(bar, CType(App.Control("ProgressBar1"), ProgressBar).Value)
    End Sub

    <Fact>
    Public Sub BurnerFailureMarksTheBurnFailed()
        App.Open()
        Send(&H402, 0)
        Assert.False(Harness.SharedField("g_bBurnSuccess"))
    End Sub
End Class
