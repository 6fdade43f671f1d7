Imports System.Reflection
Imports System.Threading

''' <summary>
''' Runs the program's Form1 on a UI thread of its own, over a sample devices folder and registry
''' made for each test by stubs/sample-devices.sh, and answers its message boxes.
''' </summary>
Public Class Harness
    Implements IDisposable

    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "tellaro-tests")
    Public Shared ReadOnly Devices As String = Path.Combine(Folder, "devices")
    Private Shared ReadOnly Timeout As TimeSpan = TimeSpan.FromSeconds(90)
    Public Form As Form1
    Private UiThread As Thread

    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Folder, "registry"))
        Environment.SetEnvironmentVariable("TELLARO_DEVICES", Devices)
    End Sub

    Public Sub New()
        Dim script As New ProcessStartInfo("sh", "sample-devices.sh " + Devices + " " + AppDomain.CurrentDomain.BaseDirectory)
        script.UseShellExecute = False
        Process.Start(script).WaitForExit()
        ' Form1 keeps its state in shared fields: a new test starts from their first values.
        Dim instance As Mutex = SharedField("g_mtxInstanceControl")
        If instance IsNot Nothing Then instance.Close()
        GetType(Form1).TypeInitializer.Invoke(Nothing, Nothing)
    End Sub

    Public Shared Function SharedField(ByVal name As String) As Object
        Return GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    Public Shared Sub SetShared(ByVal name As String, ByVal value As Object)
        GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub

    Public Sub Open()
        ' Mono reports the pointer entering a window as message &H401, the burner's progress
        ' message: the pointer is kept off the window.
        Cursor.Position = New Drawing.Point(0, 0)
        UiThread = New Thread(Sub()
                                  Form = New Form1()
                                  Application.Run(Form)
                              End Sub)
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.IsBackground = True
        UiThread.Start()
        WaitFor(Function() Form IsNot Nothing AndAlso Form.IsHandleCreated)
    End Sub

    Public Function Control(ByVal name As String) As Control
        Return Form.Controls(name)
    End Function

    Public Sub ClickStart()
        WaitFor(Function() Form.Visible)
        OnUi(Form, Sub() CType(Control("Button1"), Button).PerformClick())
    End Sub

    ''' <summary>Runs the action on the thread of the target's window, waiting at most the timeout.</summary>
    Public Shared Sub OnUi(ByVal target As Control, ByVal action As MethodInvoker)
        Assert.True(target.BeginInvoke(action).AsyncWaitHandle.WaitOne(Timeout), "timed out")
    End Sub

    Public Sub Close()
        Form.BeginInvoke(New MethodInvoker(Sub() Form.Close()))
    End Sub

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not condition()
            Assert.True(watch.Elapsed < Timeout, "timed out")
            Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>Waits for a message box, answers it and returns its text.</summary>
    Public Shared Function Answer(Optional ByVal result As DialogResult = DialogResult.OK) As String
        Dim box As Form = Nothing
        WaitFor(Function()
                    box = OpenBoxes().FirstOrDefault()
                    Return box IsNot Nothing
                End Function)
        Dim text As String = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
        OnUi(box, Sub() box.DialogResult = result)
        WaitFor(Function() Not box.Visible)
        Return text
    End Function

    Public Sub WaitForEnd()
        Assert.True(UiThread.Join(Timeout), "the window did not close")
    End Sub

    Private Shared Function OpenBoxes() As Form()
        ' The program's threads open and close forms meanwhile: a list changed during the read gives
        ' no boxes, and the caller's next poll reads it again.
        Try
            Return Application.OpenForms.Cast(Of Form).ToArray().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible).ToArray()
        Catch ex As InvalidOperationException
            Return New Form() {}
        End Try
    End Function

    ''' <summary>Closes the window, answering OK to whatever it still asks.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim closing As Boolean = False
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While UiThread IsNot Nothing AndAlso UiThread.IsAlive AndAlso watch.Elapsed < Timeout
            Dim boxes As Form() = OpenBoxes()
            For Each box As Form In boxes
                box.BeginInvoke(New MethodInvoker(Sub() box.DialogResult = DialogResult.OK))
            Next
            If boxes.Length = 0 AndAlso Not closing Then
                Close()
                closing = True
            End If
            Thread.Sleep(200)
        End While
    End Sub
End Class
