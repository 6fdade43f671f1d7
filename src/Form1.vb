' Builds bootable recovery DVDs from a disk backup and burns them, all driven by one form. The
' form's load step finds DVD writers and picks a disk and a scratch folder. The Start button
' launches a worker thread that runs MOUNTHIDDEN, COPYBOOTIMG, MODIFYBOOTIMG, CREATEIMG, CREATEISO
' and BURNISO in that order, and each step depends on files the previous one left behind. The
' steps share state through Shared fields: paths, ISO index and count, success flags, and the exit
' flag that the close handler raises to stop every step. Timers, external processes and window
' messages report progress into Label8 and ProgressBar1.
Imports System.IO
Imports System.Runtime.InteropServices
Imports BurnHelper

Public Class Form1
    ''' <summary>
    ''' Sequential layout with the string marshalled as a wide-character pointer, so the fields line
    ''' up with an unmanaged data-copy message block.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure COPYDATASTRUCT
        Dim dwdata As Integer
        Dim cbData As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public LpData As String
    End Structure
    ''' <summary>
    ''' Both LogonStart.dll entry points are loaded from a fixed system32 path and take a project
    ''' name as an ANSI string. StartThreadProc uses them to turn off a logon-startup entry after a
    ''' successful burn.
    ''' </summary>
    Declare Ansi Function DisableLogonStartup Lib "C:\windows\system32\LogonStart.dll" (ByVal strProjectName As String) As Integer
    Declare Ansi Function IsLogonStartupEnabled Lib "C:\windows\system32\LogonStart.dll" (ByVal strProjectName As String) As Boolean
    Declare Ansi Function GetUserDefaultUILanguage Lib "kernel32.dll" () As UShort
    ''' <summary>
    ''' The caller passes ES_* flag combinations. Passing ES_CONTINUOUS alone clears any display or
    ''' system requirement set earlier on the calling thread.
    ''' </summary>
    Declare Ansi Function SetThreadExecutionState Lib "Kernel32.dll" (ByVal esFlag As UInteger) As UInteger
    ''' <summary>
    ''' g_strRootPath is first the Documents folder and is then replaced in Form1_Load by the drive
    ''' chosen for scratch space. Every mount, temp and ISO path is built from it.
    ''' </summary>
    Private Shared g_strRootPath As String = ""
    Private Shared g_strProgramPath As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' The hidden partition is mounted at g_strMountHiddenPath. g_strMountHiddenPath_tmp is the
    ''' scratch tree where boot files, image pieces and the CDn folders and ISOs are built.
    ''' </summary>
    Private Shared g_strMountHiddenPath As String = ""
    Private Shared g_strMountHiddenPath_tmp As String = ""
    ''' <summary>
    ''' boot.wim is read from the scratch sources folder before MoveAll runs. The El Torito loader
    ''' is read from CD1\boot after MoveAll has moved everything into CD1.
    ''' </summary>
    Private Shared g_strBootImage As String = ""
    Private Shared g_strBootCDLoader As String = ""
    Private Shared g_strISOPath As String = ""
    Private Shared g_strISORootPath As String = ""
    Private Shared g_strWndClassName As String = ""
    ''' <summary>
    ''' Piece size passed to FullBackup. It is also the divisor in the disc-count estimate in
    ''' Form1_Load, which treats disk size in MB times g_CompressRate as the expected image size.
    ''' </summary>
    Private Shared g_iSplitImageSize As Integer = 3700
    Private Shared g_iCompressLevel As Integer = 2
    Private Shared g_iBackupDiskIndex As Integer = 0
    Private Shared g_iBackupPttnIndex As Integer = 0
    Private Shared g_CompressRate As Double = 0.85
    Private Shared g_usLanguageID As UInt16 = 0
    Declare Ansi Function GetClassName Lib "user32.dll" Alias "GetClassNameA" (ByVal hwnd As Integer, ByVal lpClassName As String, ByVal nMaxCount As Integer) As Integer
    ''' <summary>
    ''' Named mutex used only to detect a second running instance.
    ''' </summary>
    Const c_MutexName As String = "TellaRoMtx"
    Private Shared g_mtxInstanceControl As System.Threading.Mutex = Nothing
    Private Shared g_WindowHandle As System.Windows.Forms.IWin32Window
    Private Shared g_BurnHelp As New BurnHelper.ClassBurnHelper
    ''' <summary>
    ''' Maps a combo-box position to the writer number the burn helper expects. Twenty-one slots are
    ''' filled by GetWritableDVDCountAndMapping.
    ''' </summary>
    Private Shared g_DVDMap(20) As Integer
    Private Shared g_DVDWriterCount As Integer = 0
    Private Shared g_CurrentDVDWriterIndex As Integer = 0
    Private Shared g_StartThread As Threading.Thread = Nothing
    ''' <summary>
    ''' Set by the close handler. Every step, copy loop and media-wait loop checks it and returns
    ''' early, which is how a running job is cancelled.
    ''' </summary>
    Private Shared g_bExitThreadFlag As Boolean = False
    ''' <summary>
    ''' Environment.TickCount when the job started. ElapsedTimerProc subtracts it to show elapsed
    ''' time.
    ''' </summary>
    Private Shared g_iStartTickCount As Integer = 0
    ''' <summary>
    ''' Non-Nothing only while the worker thread is running. Form1_FormClosing uses that to decide
    ''' whether to ask before closing.
    ''' </summary>
    Private Shared g_ElapsedTimer As Threading.Timer = Nothing
    ''' <summary>
    ''' Progress value filled in by RDvdImage.FullBackup and polled once a second by
    ''' TimerProcBackup.
    ''' </summary>
    Private Shared g_pBackupPercent As IntPtr
    Private Shared g_BackupTimer As Threading.Timer = Nothing
    Private Shared WithEvents g_OSCDProcess As System.Diagnostics.Process = Nothing
    ''' <summary>
    ''' g_iISOIndex means the next ISO to build in CREATEISO and the disc being burned in BURNISO,
    ''' which resets it to 1. It also selects message keys such as ID_Burn_ProMsg16_n.
    ''' </summary>
    Private Shared g_iISOIndex As Integer = 1
    Private Shared g_iISOFileCount As Integer = 0
    Private Shared g_OSCDTimer As Threading.Timer = Nothing
    Private Shared g_OSCDTime As Integer = 0
    ''' <summary>
    ''' Serialises MediaDetectingProc so that only one media probe runs at a time.
    ''' </summary>
    Private Shared g_mtxMediaDetecting As New System.Threading.Mutex
    ''' <summary>
    ''' Counts consecutive code-0 probes. The wait message is shown again every 20th probe.
    ''' </summary>
    Private Shared g_MediaDetectTimeout As Integer = 0
    ''' <summary>
    ''' Last burn percent written to the label, so repeated identical WM_USER+1 messages do not
    ''' rewrite the text.
    ''' </summary>
    Private Shared g_iOldPct As Integer = -1
    ''' <summary>
    ''' g_bBurnSuccess is cleared by WndProc on message &amp;H402 or by a failed burn call.
    ''' g_bCheckSuccess is cleared when verification fails. BURNISO and StartThreadProc pick their
    ''' error text from these two flags.
    ''' </summary>
    Private Shared g_bBurnSuccess As Boolean = True
    Private Shared g_bCheckSuccess As Boolean = True
    ''' <summary>
    ''' True while a burn runs. MediaDetectingProc skips its probe while this is set.
    ''' </summary>
    Private Shared g_bBurnInProgress As Boolean = False
    Private Shared WithEvents g_BurnProcess As System.Diagnostics.Process = Nothing
    Private Shared g_CheckTimer As Threading.Timer = Nothing
    Private Shared g_pCheckPercent As IntPtr
    Private Shared g_DriveLetter As String
    Private Shared g_fPowerInstall As Boolean = False
    Private Shared g_PowerTimer As Threading.Timer = Nothing
    ''' <summary>
    ''' SetThreadExecutionState flags. TimerProcPower ORs them together, and Form1_FormClosed passes
    ''' ES_CONTINUOUS alone to release them.
    ''' </summary>
    Private Shared ES_SYSTEM_REQUIRED As UInt32 = 1
    Private Shared ES_DISPLAY_REQUIRED As UInt32 = 2
    Private Shared ES_CONTINUOUS As UInt32 = 2147483648
    Private Shared g_DelTmpDirTimer As Threading.Timer = Nothing
    ''' <summary>
    ''' Load runs in this order: single-instance check, language set-up, the install-reboot registry
    ''' check, writer discovery, disc-count estimate, leftover cleanup, scratch-drive choice, temp
    ''' folder creation, burn-engine choice, then label texts. Any End call here quits before the
    ''' form is shown.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim bCreateNewed As Boolean = False
        Try
            ' If OpenExisting succeeds, another instance already owns the mutex and this one ends.
            ' Only the not-found exception leads to creating the mutex.
            g_mtxInstanceControl = System.Threading.Mutex.OpenExisting(c_MutexName)
        Catch ex As System.Threading.WaitHandleCannotBeOpenedException
            bCreateNewed = True
        End Try
        If bCreateNewed = True Then
            g_mtxInstanceControl = New System.Threading.Mutex(False, c_MutexName)
        Else
            End
        End If
        ' The worker thread and the Threading.Timer callbacks write straight to labels and the
        ' progress bar, which this setting allows.
        CheckForIllegalCrossThreadCalls = False
        g_WindowHandle = Me
        g_usLanguageID = GetUserDefaultUILanguage()
        CLanguage.Init(g_usLanguageID)
        Dim oFlag As Object = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\BRIVERIA\AI Recovery", "InstallReboot", Nothing)
        ' A stored InstallReboot value of 0 shows the reboot message and ends the program.
        If oFlag = 0 Then
            MessageBox.Show(CLanguage.GetString("ID_Burn_Reboot"), "AI RECOVERY")
            End
        End If
        ' The count returned here bounds the combo items. Button1 stays disabled when no writer is
        ' found.
        g_DVDWriterCount = g_BurnHelp.GetWritableDVDCountAndMapping(g_DVDMap)
        If g_DVDWriterCount = 0 Then
            MessageBox.Show(CLanguage.GetString("ID_Burn_Err6"))
            Button1.Enabled = False
        Else
            Dim i As Integer
            For i = 0 To g_DVDWriterCount - 1
                Dim strDriveInfo As String = g_BurnHelp.GetDVDDriveInfo(g_DVDMap(i))
                ComboBox1.Items.Add(strDriveInfo)
            Next
            g_CurrentDVDWriterIndex = 0
            ComboBox1.SelectedIndex = g_CurrentDVDWriterIndex
            Button1.Enabled = True
        End If

        Dim iDiscCount As Integer = 0
        Dim dwDiskCount As Integer = 0
        Dim dwDiskSizeMB As Integer = 0
        Try
            ' Picks the first disk whose size is nonzero as the backup source. dwDiskSizeMB keeps
            ' that disk's value for the estimate and the checks below.
            dwDiskCount = RDvdImage.GetDiskCount()
            Dim i As Integer
            For i = 0 To dwDiskCount - 1
                dwDiskSizeMB = RDvdImage.GetTotalSectors(i) / 2048
                If dwDiskSizeMB <> 0 Then
                    g_iBackupDiskIndex = i
                    Exit For
                End If
            Next i
            If dwDiskSizeMB > 0 Then
                ' Estimated disc count, clamped to between 1 and 9. Example: 10000 MB gives
                ' 10000*0.85-1 = 8499, 8499\3700 = 2, plus 1 = 3, so Label1 gets ID_Burn_Text0_3.
                iDiscCount = (dwDiskSizeMB * g_CompressRate - 1) \ g_iSplitImageSize + 1
                If iDiscCount > 9 Then
                    iDiscCount = 9
                ElseIf iDiscCount <= 0 Then
                    iDiscCount = 1
                End If
            End If
        Catch ex As Exception
            ' If disk enumeration throws, the one-disc text is shown.
            iDiscCount = 1
        End Try
        g_strRootPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        g_strMountHiddenPath = g_strRootPath + "\recovery"
        g_strMountHiddenPath_tmp = g_strRootPath + "\recovery_tmp"
        ' Runs cleanup against the Documents-based paths before the scratch drive is chosen. This
        ' clears a mount or temp tree left by an earlier run in that location.
        restore_recovery()

        ' Uses the first fixed, ready drive whose AvailableFreeSpace/1024 is at least the disk's
        ' GetTotalSectors value. C:\ maps to the Documents folder, and any other drive maps to a
        ' fixed subfolder at its root.
        If dwDiskSizeMB > 0 Then
            g_strRootPath = ""
            Dim drives As DriveInfo() = DriveInfo.GetDrives()
            Dim rdi As DriveInfo
            For Each rdi In drives
                If (rdi.DriveType = DriveType.Fixed AndAlso rdi.IsReady) Then
                    If ((rdi.AvailableFreeSpace / 1024) >= RDvdImage.GetTotalSectors(g_iBackupDiskIndex)) Then
                        If rdi.Name = "C:\" Then
                            g_strRootPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                        Else
                            g_strRootPath = rdi.Name + "Briveria\RecoveryDVD"
                        End If
                        Exit For
                    End If
                End If
            Next
            ' If no drive qualifies, the paths fall back to Documents but Start stays disabled and
            ' Label8 shows the space error.
            If g_strRootPath = "" Then
                g_strRootPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                Label8.Text = CLanguage.GetString("ID_Burn_Err11")
                Button1.Enabled = False
            Else
                Label8.Text = CLanguage.GetString("ID_Burn_Text4")
            End If
        Else
            Label8.Text = CLanguage.GetString("ID_Burn_Err1")
            Button1.Enabled = False
        End If
        ' The paths are rebuilt here because g_strRootPath may have changed. All later steps use
        ' these values.
        g_strMountHiddenPath = g_strRootPath + "\recovery"
        g_strMountHiddenPath_tmp = g_strRootPath + "\recovery_tmp"
        g_strBootImage = g_strMountHiddenPath_tmp + "\sources\boot.wim"
        g_strBootCDLoader = g_strMountHiddenPath_tmp + "\CD1\boot\etfsboot.com"
        'create tmp folder 
        Dim tmpFolderDir As New DirectoryInfo(g_strMountHiddenPath_tmp)
        ' The temp folder must exist before BurnEngine.txt is written into it. If it cannot be
        ' created, the program ends.
        Try
            If Not Directory.Exists(tmpFolderDir.FullName) Then
                Directory.CreateDirectory(tmpFolderDir.FullName)
            End If
        Catch ex As Exception
            End
        End Try
        'check power and burn engine
        g_fPowerInstall = False
        Try
            g_fPowerInstall = CPowerBurner.IsPower2GoInstalled()
        Catch ex As Exception
            g_fPowerInstall = False
        End Try

        Dim strBurnEngine As String
        ' The engine name goes to the registry and to BurnEngine.txt. MoveAll later carries that
        ' file into CD1, and CREATEISO copies it onto every later disc.
        If g_fPowerInstall = True Then
            strBurnEngine = "Power2Go"
        Else
            strBurnEngine = "MS IMAPI2"
        End If
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\BRIVERIA\AI Recovery", "BurnEngine", strBurnEngine)
        'create BurnEngine.txt
        Dim strFilePath As String = g_strMountHiddenPath_tmp + "\BurnEngine.txt"
        System.IO.File.WriteAllText(strFilePath, strBurnEngine)
        Dim strMsgText As String = "ID_Burn_Text0_" + iDiscCount.ToString
        
        Button1.Text = CLanguage.GetString("ID_Burn_Btn")
        Label7.Text = "00:00:00"
        Label1.Text = CLanguage.GetString(strMsgText)
        Label2.Text = CLanguage.GetString("ID_Burn_Text2")
        Label3.Text = CLanguage.GetString("ID_Burn_Text3")
        Label4.Text = CLanguage.GetString("ID_Burn_Text5")
    End Sub

    ''' <summary>
    ''' Closing while g_ElapsedTimer exists means a job is running. OK raises g_bExitThreadFlag so
    ''' each step stops at its next check, and Cancel keeps the form open. Any exception lets the
    ''' close go ahead.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            If IsNothing(g_ElapsedTimer) Then
                e.Cancel = False
            Else
                If MessageBox.Show(CLanguage.GetString("ID_Burn_Cls2"), "AI RECOVERY", MessageBoxButtons.OKCancel, MessageBoxIcon.Information) = Windows.Forms.DialogResult.OK Then
                    g_bExitThreadFlag = True
                    WriteMsg(CLanguage.GetString("ID_Burn_Cls3"))
                    e.Cancel = False
                Else
                    e.Cancel = True
                End If
            End If
        Catch ex As Exception
            e.Cancel = False
        End Try
    End Sub

    ''' <summary>
    ''' Teardown stops verification, the burn (either engine), oscdimg and backup, then aborts the
    ''' worker thread, releases the execution-state request and removes the mount point and temp
    ''' tree. Each stage has its own Try so that one failure does not skip the rest.
    ''' </summary>
    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Me.Hide()
        Try
            If Not IsNothing(g_ElapsedTimer) Then g_ElapsedTimer.Dispose()
        Catch ex As Exception
        End Try
        Try
            If Not IsNothing(g_CheckTimer) Then g_CheckTimer.Dispose()
        Catch ex As Exception
        End Try
        Try
            CDiscvrfy.Uninit()
        Catch ex As Exception
        End Try
        Try
            If g_fPowerInstall Then
                ' With CPowerBurner the burn is aborted through its API. Otherwise the external
                ' BurnHelper.exe is killed and waited on.
                CPowerBurner.AbortBurning()
            Else
                If Not IsNothing(g_BurnProcess) Then
                    If g_BurnProcess.HasExited = False Then
                        g_BurnProcess.Kill()
                        g_BurnProcess.WaitForExit()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Try
            If Not IsNothing(g_OSCDTimer) Then g_OSCDTimer.Dispose()
            If Not IsNothing(g_OSCDProcess) Then
                If g_OSCDProcess.HasExited = False Then
                    g_OSCDProcess.Kill()
                    g_OSCDProcess.WaitForExit()
                End If
            End If
        Catch ex As Exception
        End Try
        Try
            If Not IsNothing(g_BackupTimer) Then g_BackupTimer.Dispose()
            ' Runs after the backup timer is disposed, so TimerProcBackup no longer reads
            ' g_pBackupPercent.
            RDvdImage.Terminate()
        Catch ex As Exception
        End Try
        Try
            If Not IsNothing(g_PowerTimer) Then g_PowerTimer.Dispose()
        Catch ex As Exception
        End Try
        Try
            If Not IsNothing(g_StartThread) Then
                If g_StartThread.IsAlive Then
                    g_StartThread.Abort()
                End If
            End If
        Catch ex As Exception
        End Try
        ' ES_CONTINUOUS alone undoes the display and system requirements that TimerProcPower keeps
        ' setting.
        SetThreadExecutionState(ES_CONTINUOUS)
        ' g_bExitThreadFlag is True if the user cancelled. In that case restore_recovery keeps
        ' retrying the temp-tree delete until it succeeds.
        restore_recovery()
    End Sub

    ''' <summary>
    ''' The writer choice is locked for the whole job, because every step reads
    ''' g_CurrentDVDWriterIndex.
    ''' </summary>
    Private Sub StartButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ComboBox1.Enabled = False
        Button1.Enabled = False
        g_StartThread = New Threading.Thread(AddressOf Me.StartThreadProc)
        g_StartThread.Start()
    End Sub

    Private Sub TimerProcPower(ByVal state As Object)
        ' Repeated every 10 seconds by g_PowerTimer so the system and display stay awake during
        ' the long backup and burns.
        SetThreadExecutionState(ES_DISPLAY_REQUIRED Or ES_SYSTEM_REQUIRED Or ES_CONTINUOUS)
    End Sub

    ''' <summary>
    ''' Runs the whole job on a background thread. Each step maps its failure to its own message
    ''' key: Err1 mount, Err2 copy, Err3 boot-image edit, Err4 backup, Err5 ISO build, and Err7 or
    ''' Err10 burn. All failures jump to Label_Err. The progress bar reaches 20 after the first
    ''' three steps, which is where TimerProcBackup's 20 + percent\3 starts.
    ''' </summary>
    Private Sub StartThreadProc()
        g_iStartTickCount = Environment.TickCount
        g_ElapsedTimer = New Threading.Timer(AddressOf ElapsedTimerProc)
        g_ElapsedTimer.Change(0, 1000)
        g_PowerTimer = New Threading.Timer(AddressOf TimerProcPower)
        g_PowerTimer.Change(0, 10000)
        Dim bRet As Boolean = False
        Dim strErrText As String = ""
        Try
            If MOUNTHIDDEN() = True Then
                ProgressBar1.Increment(5)
            Else
                strErrText = CLanguage.GetString("ID_Burn_Err1")
                GoTo Label_Err
            End If
            Me.Update()
            If COPYBOOTIMG() = True Then
                ProgressBar1.Increment(10)
                Me.Update()
            Else
                strErrText = CLanguage.GetString("ID_Burn_Err2")
                GoTo Label_Err
            End If
            Me.Update()
            If MODIFYBOOTIMG() = True Then
                ProgressBar1.Increment(5)
                Me.Update()
            Else
                strErrText = CLanguage.GetString("ID_Burn_Err3")
                GoTo Label_Err
            End If
            Me.Update()
            If CREATEIMG() = True Then
                Me.Update()
            Else
                strErrText = CLanguage.GetString("ID_Burn_Err4")
                GoTo Label_Err
            End If
            Me.Update()
            If CREATEISO() = True Then
                Me.Update()
            Else
                strErrText = CLanguage.GetString("ID_Burn_Err5")
                GoTo Label_Err
            End If
            Dim r As Long = 0
            ' Reads the form's window class name into a 256-space buffer capped at 255 characters,
            ' then trims it to the returned length. The name is passed to both burn paths along
            ' with the ISO.
            g_strWndClassName = Space(256)
            r = GetClassName(Me.Handle, g_strWndClassName, 255)
            If r > 0 Then
                g_strWndClassName = Strings.Left(g_strWndClassName, r)
            End If
            If BURNISO() = True Then
                bRet = True
            Else
                ' g_bCheckSuccess False means the burn finished but verification failed, so the
                ' verification message Err10 is shown instead of the burn message Err7.
                If g_bCheckSuccess = True Then
                    strErrText = CLanguage.GetString("ID_Burn_Err7")
                    GoTo Label_Err
                Else
                    strErrText = CLanguage.GetString("ID_Burn_Err10")
                    GoTo Label_Err
                End If
            End If
        Catch ex As Exception
            strErrText = ex.Message
            bRet = False
        End Try
Label_Err:
        Try
            ' Setting g_ElapsedTimer to Nothing marks the job as finished, so a later close no
            ' longer asks for confirmation.
            g_ElapsedTimer.Dispose()
            g_ElapsedTimer = Nothing
            g_PowerTimer.Dispose()
        Catch ex As Exception
        End Try
        ' After a user cancel, no error or success dialog is shown. Form1_FormClosed does the
        ' cleanup.
        If g_bExitThreadFlag = True Then
            GoTo Label_End
        End If
        If bRet = False Then
            strErrText = strErrText + " "
            Dim strAppendText As String = CLanguage.GetString("ID_Burn_Err8")
            WriteMsg(strErrText + strAppendText)
            MessageBox.Show(g_WindowHandle, strErrText, "AI RECOVERY")
            Me.Update()
        Else
            Try
                Button1.Enabled = False
                ComboBox1.Enabled = False
                ProgressBar1.Value = 100
                WriteMsg(CLanguage.GetString("ID_Burn_ProMsg14"))
                Me.Update()
                MessageBox.Show(g_WindowHandle, CLanguage.GetString("ID_Burn_ProMsg15"), "AI RECOVERY")
                Try
                    Dim strLogonStartupProject As String = "AIRecoveryRemind"
                    ' On success, a logon-startup entry for the named project is turned off if it
                    ' is enabled. If that DLL call throws, the program ends at once.
                    Dim fEnabled As Boolean = IsLogonStartupEnabled(strLogonStartupProject)
                    If fEnabled Then
                        DisableLogonStartup(strLogonStartupProject)
                    End If
                Catch ex As Exception
                    End
                End Try
                ' Closing the form triggers the normal teardown, including deletion of the temp
                ' tree.
                Me.Close()
            Catch ex As Exception
            End Try
        End If
Label_End:
    End Sub

    ''' <summary>
    ''' Formats elapsed seconds as hh:mm:ss. Example: 3725 s gives 3725\3600 = 1, (3725\60) Mod 60 =
    ''' 2, and 3725 Mod 60 = 5, so 01:02:05.
    ''' </summary>
    Private Sub ElapsedTimerProc(ByVal state As Object)
        Dim strHour As String, strMinute As String, strSecond As String
        Dim iTickCount As Integer
        Try
            iTickCount = CInt((Environment.TickCount - g_iStartTickCount) / 1000)
            strHour = Format(iTickCount \ (60 * 60), "00")
            strMinute = Format(iTickCount \ 60 Mod 60, "00")
            strSecond = Format(iTickCount Mod 60, "00")
            Label7.Text = strHour & ":" & strMinute & ":" & strSecond
            Label7.Update()
        Catch ex As Exception
        End Try
    End Sub
    'Function for Instance

    Private Function MOUNTHIDDEN()
        Dim bRet As Boolean = False
        Try
            If g_bExitThreadFlag = True Then
                GoTo Label_Err
            End If
            WriteMsg(CLanguage.GetString("ID_Burn_ProMsg1"))
            Me.Update()
            If Not Directory.Exists(g_strMountHiddenPath) Then
                System.IO.Directory.CreateDirectory(g_strMountHiddenPath)
                If Not HidMnt.HiddenMount(g_iBackupDiskIndex, g_iBackupPttnIndex, g_strMountHiddenPath) Then
                    GoTo Label_Err
                End If
                sleep(3000)
            End If
            ' The partition is accepted only if briveria.swm or briveria.wim sits at its root.
            If IO.File.Exists(g_strMountHiddenPath + "\briveria.swm") = True Or IO.File.Exists(g_strMountHiddenPath + "\briveria.wim") = True Then

            Else
                GoTo Label_Err
            End If
            bRet = True
        Catch ex As Exception
            bRet = False
        End Try
Label_Err:
        Return bRet
    End Function

    ''' <summary>
    ''' Copies the boot files out of the mounted partition, then unmounts it and removes the empty
    ''' mount folder. Later steps therefore read only from the temp tree.
    ''' </summary>
    Private Function COPYBOOTIMG()

        Dim bRet As Boolean = False
        Try
            If g_bExitThreadFlag = True Then
                GoTo Label_Err
            End If
            WriteMsg(CLanguage.GetString("ID_Burn_ProMsg2"))
            Me.Update()
            If Copy() <> True Then
                GoTo Label_Err
            End If
            HidMnt.HiddenUnMount(g_strMountHiddenPath)
            If Directory.Exists(g_strMountHiddenPath) Then
                Directory.Delete(g_strMountHiddenPath)
            End If
            bRet = True
        Catch ex As Exception
            bRet = False
        End Try
Label_Err:
        Return bRet
    End Function
    ''' <summary>
    ''' Only BOOTMGR and IMAGEX.EXE are taken from the partition root. A target folder is created
    ''' for every root subdirectory, but only BOOT, EFI and SOURCES are filled. Name comparisons are
    ''' case-insensitive through UCase.
    ''' </summary>
    Private Function Copy()
        If g_bExitThreadFlag = True Then
            Return False
        End If
        Dim sourceDir As New DirectoryInfo(g_strMountHiddenPath)
        Dim targetDir As New DirectoryInfo(g_strMountHiddenPath_tmp)
        Try
            If Not Directory.Exists(targetDir.FullName) Then
                Directory.CreateDirectory(targetDir.FullName)
            End If
        Catch ex As Exception
            Return False
        End Try

        Try
            For Each fi As FileInfo In sourceDir.GetFiles()
                If g_bExitThreadFlag = True Then
                    Return False
                End If
                If Strings.UCase(fi.Name) = "BOOTMGR" Or Strings.UCase(fi.Name) = "IMAGEX.EXE" Then
                    Try
                        fi.CopyTo(System.IO.Path.Combine(targetDir.ToString, fi.Name), True)
                    Catch ex As Exception
                        Return False
                    End Try
                    My.Computer.FileSystem.CopyFile(fi.FullName, System.IO.Path.Combine(targetDir.ToString, fi.Name), True)
                End If
            Next
            For Each subSourceDir As DirectoryInfo In sourceDir.GetDirectories()
                Dim subTargetDir As DirectoryInfo = targetDir.CreateSubdirectory(subSourceDir.Name)
                If Strings.UCase(subSourceDir.Name).CompareTo("BOOT") = 0 _
                    Or Strings.UCase(subSourceDir.Name).CompareTo("EFI") = 0 _
                    Or Strings.UCase(subSourceDir.Name).CompareTo("SOURCES") = 0 Then
                    If CopyAll(subSourceDir, subTargetDir) <> True Then
                        Return False
                    End If
                End If
            Next
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Recursive copy used for the boot folders. A target path containing $RECYCLE.BIN counts as
    ''' done, and any copy or listing error returns False so that COPYBOOTIMG fails.
    ''' </summary>
    Private Function CopyAll(ByVal source As DirectoryInfo, ByVal target As DirectoryInfo)
        If g_bExitThreadFlag = True Then
            Return False
        End If
        If Strings.UCase(target.FullName).IndexOf("$RECYCLE.BIN") <> -1 Then
            Return True
        End If
        Try
            If Not Directory.Exists(target.FullName) Then
                Directory.CreateDirectory(target.FullName)
            End If
        Catch ex As Exception
            Return False
        End Try

        Try
            For Each fi As FileInfo In source.GetFiles()
                If g_bExitThreadFlag = True Then
                    Return False
                End If
                ' The recovery images stay out of the boot copy: WINRE.WIM, BRIVERIA.WIM, and any
                ' name containing SWM anywhere, case-insensitively.
                If Strings.UCase(fi.Name) = "WINRE.WIM" Or Strings.UCase(fi.Name) = "BRIVERIA.WIM" Or InStr(Strings.UCase(fi.Name), "SWM") > 0 Then
                    'do nothing
                Else
                    Try
                        fi.CopyTo(System.IO.Path.Combine(target.ToString, fi.Name), True)
                    Catch ex As Exception
                        Return False
                    End Try
                    My.Computer.FileSystem.CopyFile(fi.FullName, System.IO.Path.Combine(target.ToString, fi.Name), True)
                End If
            Next
        Catch ex As Exception
            Return False
        End Try

        Try
            For Each subdir As DirectoryInfo In source.GetDirectories()
                Dim nextTargetSubDir As DirectoryInfo = target.CreateSubdirectory(subdir.Name)
                If Strings.UCase(subdir.Name).CompareTo("$RECYCLE.BIN") = 0 Then
                    'do nothing
                Else
                    If CopyAll(subdir, nextTargetSubDir) <> True Then
                        Return False
                    End If
                End If

            Next
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Writes the language ID and model name to text files, mounts boot.wim read-write, adds fonts,
    ''' language files, drivers and the restore tools into its ghost folder, commits it, and then
    ''' moves the temp tree into CD1. Any failure returns False, but the unmount runs in every case
    ''' once the mount was tried.
    ''' </summary>
    Private Function MODIFYBOOTIMG()
        If g_bExitThreadFlag = True Then
            Return False
        End If
        WriteMsg(CLanguage.GetString("ID_Burn_ProMsg3"))
        Me.Update()
        sleep(500)
        Dim bRet As Boolean = True
        Dim strFilePath As String = g_strProgramPath + "\RDVD_LanguageID.txt"
        Dim strLangID As String = g_usLanguageID.ToString
        System.IO.File.WriteAllText(strFilePath, strLangID)

        Dim strModel As String = ""
        Dim strBoard As String = ""
        Dim strNBModuleName As String = ""
        Dim szModel(100) As Char
        Dim szBoard(100) As Char
        szModel(0) = Chr(0)
        szBoard(0) = Chr(0)
        Try
            ' The model name is preferred and the board name is the fallback. If both are empty,
            ' or the call returns False, the step fails with ID_WinRe_Err5. Each buffer is cut at
            ' its first NUL.
            Dim bRc = CModuleName.GetModelNameW(szModel, 100, szBoard, 100)
            If bRc Then
                strModel = New String(szModel).Split(Chr(0))(0)
                strBoard = New String(szBoard).Split(Chr(0))(0)
                If strModel.Length <> 0 Then
                    strNBModuleName = strModel
                ElseIf strBoard.Length = 0 Then
                    MessageBox.Show(g_WindowHandle, CLanguage.GetString("ID_WinRe_Err5"), "AI RECOVERY")
                    bRet = False
                Else
                    strNBModuleName = strBoard
                End If
            Else
                MessageBox.Show(g_WindowHandle, CLanguage.GetString("ID_WinRe_Err5"), "AI RECOVERY")
                bRet = False
            End If
        Catch ex As Exception
            WriteMsg(ex.Message())
            Me.Update()
            bRet = False
        End Try
        If bRet = False Then
            Return bRet
        End If

        Try
            strFilePath = g_strProgramPath + "\RDVD_NBModuleName.txt"
            System.IO.File.WriteAllText(strFilePath, strNBModuleName)
        Catch ex As Exception
            WriteMsg(ex.Message())
            Me.Update()
            bRet = False
        End Try


        If bRet Then
            Try
                If mount_boot(True) Then
                    ' Each of the two fonts is copied only if it exists on C:. The remaining files
                    ' are required, and a missing one throws, which fails the step.
                    If System.IO.File.Exists("C:\Windows\Fonts\simsun.ttc") Then
                        System.IO.File.Copy("C:\Windows\Fonts\simsun.ttc", g_strRootPath + "\boot\Windows\Fonts\simsun.ttc", True)
                    End If
                    If System.IO.File.Exists("C:\Windows\Fonts\gulim.ttc") Then
                        System.IO.File.Copy("C:\Windows\Fonts\gulim.ttc", g_strRootPath + "\boot\Windows\Fonts\gulim.ttc", True)
                    End If

                    System.IO.File.Copy(g_strProgramPath + "\RecoveryDVDLang.dll", g_strRootPath + "\boot\ghost\RecoveryDVDLang.dll", True)
                    System.IO.File.Copy(g_strProgramPath + "\RecoveryDVDLang.ini", g_strRootPath + "\boot\ghost\RecoveryDVDLang.ini", True)
                    ' The two text files are moved rather than copied, so nothing is left in the
                    ' program folder after a successful mount.
                    System.IO.File.Move(g_strProgramPath + "\RDVD_LanguageID.txt", g_strRootPath + "\boot\ghost\RDVD_LanguageID.txt")
                    System.IO.File.Move(g_strProgramPath + "\RDVD_NBModuleName.txt", g_strRootPath + "\boot\ghost\RDVD_NBModuleName.txt")

                    System.IO.File.Copy(g_strProgramPath + "\rcdio.sys", g_strRootPath + "\boot\ghost\rcdio.sys", True)
                    System.IO.File.Copy(g_strProgramPath + "\rcdio64.sys", g_strRootPath + "\boot\ghost\rcdio64.sys", True)
                    System.IO.File.Copy(g_strProgramPath + "\rcdio.dll", g_strRootPath + "\boot\ghost\rcdio.dll", True)

                    System.IO.File.Copy(g_strProgramPath + "\RecoverDVD\WinpeRestore.exe", g_strRootPath + "\boot\ghost\Recovery_HD.exe", True)
                    System.IO.File.Copy(g_strProgramPath + "\RecoverDVD\abrtcomp.dll", g_strRootPath + "\boot\ghost\abrtcomp.dll", True)
                    System.IO.File.Copy(g_strProgramPath + "\RecoverDVD\abrtexpt.dll", g_strRootPath + "\boot\ghost\abrtexpt.dll", True)
                    System.IO.File.Copy(g_strProgramPath + "\RecoverDVD\abrthpttn.dll", g_strRootPath + "\boot\ghost\abrthpttn.dll", True)
                    System.IO.File.Copy(g_strProgramPath + "\RecoverDVD\abrtimg.dll", g_strRootPath + "\boot\ghost\abrtimg.dll", True)
                    System.IO.File.Copy(g_strProgramPath + "\RecoverDVD\abrtmgr.dll", g_strRootPath + "\boot\ghost\abrtmgr.dll", True)
                    System.IO.File.Copy(g_strProgramPath + "\RecoverDVD\oledlg.dll", g_strRootPath + "\boot\ghost\oledlg.dll", True)
                    System.IO.File.Copy(g_strProgramPath + "\RecoverDVD\ssd_script.txt", g_strRootPath + "\boot\ghost\ssd_script.txt", True)
                    System.IO.File.Copy(g_strProgramPath + "\RecoverDVD\ssd_active.txt", g_strRootPath + "\boot\ghost\ssd_active.txt", True)
                Else
                    bRet = False
                End If
            Catch ex As Exception
                WriteMsg(ex.Message)
                Me.Update()
                bRet = False
            End Try
            ' Unmount with commit writes the changes back into boot.wim before the tree is moved.
            ' It also runs when the mount failed.
            mount_boot(False)
            sleep(1000)

            If bRet Then
                Dim sourceDir As New DirectoryInfo(g_strMountHiddenPath_tmp)
                Dim targetDir As New DirectoryInfo(g_strMountHiddenPath_tmp + "\CD1")
                ' MoveAll reports success only if at least one subdirectory other than CD1 was
                ' moved, so a temp tree holding only files fails here.
                If MoveAll(sourceDir, targetDir) = False Then
                    bRet = False
                End If
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' bMount True runs imagex /mountrw synchronously, then checks up to 11 times, one second
    ''' apart, for files to appear in root\boot. False runs /unmount /commit and then removes the
    ''' mount folder, retrying every 300 ms while it still exists.
    ''' </summary>
    Private Function mount_boot(ByVal bMount As Boolean)
        Dim i As Integer
        If bMount = True Then
            If Not System.IO.Directory.Exists(g_strRootPath + "\boot") Then
                System.IO.Directory.CreateDirectory(g_strRootPath + "\boot")
            End If
            Try
                Shell(Chr(34) + g_strMountHiddenPath_tmp + "\imagex.exe" + Chr(34) + " /mountrw " + Chr(34) + g_strBootImage + Chr(34) + " 1 " + Chr(34) + g_strRootPath + "\boot" + Chr(34), AppWinStyle.Hide, True)
            Catch ex As Exception
                Return False
            End Try

            i = 0
            While i <= 10
                If Directory.GetFiles(g_strRootPath + "\boot").Length > 0 Then
                    Return True
                End If
                i = i + 1
                sleep(1000)
            End While
            Return False
        Else
            Try
                Shell(Chr(34) + g_strMountHiddenPath_tmp + "\imagex.exe" + Chr(34) + " /unmount /commit " + Chr(34) + g_strRootPath + "\boot" + Chr(34), AppWinStyle.Hide, True)
            Catch ex As Exception
                Return False
            Finally
                While System.IO.Directory.Exists(g_strRootPath + "\boot")
                    System.IO.Directory.Delete(g_strRootPath + "\boot")
                    sleep(300)
                End While
            End Try

        End If
        Return True
    End Function

    ''' <summary>
    ''' Moves every file and every subdirectory except CD1 from source into target. CD1 is skipped
    ''' because it is the target itself.
    ''' </summary>
    Private Function MoveAll(ByVal source As DirectoryInfo, ByVal target As DirectoryInfo)
        If Not target.Exists Then
            Directory.CreateDirectory(target.FullName)
        End If

        For Each fi As FileInfo In source.GetFiles()
            fi.MoveTo(target.FullName + "\" + fi.Name)
        Next

        Dim renameFlag As Boolean = False
        For Each subdir As DirectoryInfo In source.GetDirectories()
            If Strings.UCase(subdir.Name).CompareTo("CD1") <> 0 Then
                subdir.MoveTo(target.FullName + "\" + subdir.Name)
                renameFlag = True
            End If
        Next

        Return renameFlag
    End Function

    ''' <summary>
    ''' Called each second during the backup. A reported percent p below 99 is shown as p+1, and the
    ''' bar is set to 20 + (p+1)\3. Example: p = 59 shows 60% and bar 40. When p is 99 the bar is
    ''' fixed at 50.
    ''' </summary>
    Private Sub TimerProcBackup(ByVal state As Object)
        Dim strMsgText As String = CLanguage.GetString("ID_Burn_ProMsg4")
        If g_pBackupPercent.ToInt32 < 99 Then
            Dim strPercent As String = (g_pBackupPercent.ToInt32 + 1).ToString
            ProgressBar1.Value = 20 + CInt(strPercent) \ 3
            WriteMsg(strMsgText + "  " + strPercent + "%")
        ElseIf g_pBackupPercent.ToInt32 = 99 Then
            Dim strPercent As String = (g_pBackupPercent.ToInt32 + 1).ToString
            WriteMsg(strMsgText + "  " + strPercent + "%")
            ProgressBar1.Value = 50
        End If
    End Sub

    ''' <summary>
    ''' Recursively sums file lengths under path, with each length cast to UInteger.
    ''' </summary>
    Private Function GetFolderSize(ByVal path As String) As UInteger
        Dim folderSize As UInteger = 0
        Dim di As New DirectoryInfo(path)
        Dim FileSize As UInteger = 0

        For Each fi As FileInfo In di.GetFiles()
            FileSize = CType(fi.Length, UInteger)
            folderSize = folderSize + FileSize
        Next

        For Each diChild As DirectoryInfo In di.GetDirectories()
            FileSize = GetFolderSize(diChild.FullName)
            folderSize = folderSize + FileSize
        Next

        Return folderSize
    End Function

    Private Function CREATEIMG() As Object
        Try
            g_BackupTimer = New Threading.Timer(AddressOf TimerProcBackup)
            g_BackupTimer.Change(0, 1000)
            ' Any return other than 0 is failure. The first piece is BriveriaRdvd.img, and further
            ' pieces are looked up below as BriveriaRdvd.001, .002 and so on.
            Dim backupret As Integer = RDvdImage.FullBackup(g_iBackupDiskIndex, g_strMountHiddenPath_tmp + "\BriveriaRdvd.img", g_pBackupPercent, g_iSplitImageSize, g_iCompressLevel)
            g_BackupTimer.Dispose()
            If backupret <> 0 Then
                Return False
            End If
            Dim I As Integer = 0
            While True
                If I = 0 Then
                    If My.Computer.FileSystem.FileExists(g_strMountHiddenPath_tmp + "\BriveriaRdvd.img") = False Then
                        Exit While
                    Else
                        I = I + 1
                    End If
                Else
                    If My.Computer.FileSystem.FileExists(g_strMountHiddenPath_tmp + "\BriveriaRdvd." + Format(I, "000")) = False Then
                        Exit While
                    Else
                        I = I + 1
                    End If
                End If
            End While
            Dim strMsgText As String = "ID_Burn_Text1_" + I.ToString
            Label1.Text = CLanguage.GetString(strMsgText)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds CDn.iso files one after another until the next piece is missing, the exit flag is set
    ''' or oscdimg fails to run. It then checks that CD1.iso through CDcount.iso all exist. Success
    ''' sets the bar to 70.
    ''' </summary>
    Private Function CREATEISO()
        If g_bExitThreadFlag = True Then
            Return False
        End If
        Dim bRet As Boolean = True
        ' Old ISOs anywhere in the temp tree are deleted before the first build, so the existence
        ' check below sees only files from this run.
        If g_iISOIndex = 1 Then
            For Each SourceFilePath As String In My.Computer.FileSystem.GetFiles( _
                        g_strMountHiddenPath_tmp, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "*.iso")
                My.Computer.FileSystem.DeleteFile(SourceFilePath)
            Next
        End If


        ' TimerProcOSCD adds one second to g_OSCDTime on each tick and nudges the bar, without
        ' passing 70.
        g_OSCDTimer = New Threading.Timer(AddressOf TimerProcOSCD)
        g_OSCDTimer.Change(0, 1000)

        Dim strMsgText As String = CLanguage.GetString("ID_Burn_ProMsg5")
        WriteMsg(strMsgText + " " + "00:00:00")

        Do
            Try
                g_strISOPath = g_strMountHiddenPath_tmp + "\CD" + g_iISOIndex.ToString + ".iso"
                g_strISORootPath = g_strMountHiddenPath_tmp + "\CD" + g_iISOIndex.ToString
                ' Disc 1 holds the boot files and BriveriaRdvd.img. Disc n (n >= 2) gets piece
                ' n-1 (.001, .002, ...) plus a copy of BurnEngine.txt. For example, .img with two
                ' pieces gives CD1.iso to CD3.iso.
                If g_iISOIndex = 1 Then
                    Dim filePath As String = g_strMountHiddenPath_tmp + "\BriveriaRdvd.img"
                    Dim destPath As String = g_strISORootPath + "\BriveriaRdvd.img"
                    ' If BriveriaRdvd.img is absent, CD1 is still built from the boot files alone.
                    If My.Computer.FileSystem.FileExists(filePath) Then
                        My.Computer.FileSystem.MoveFile(filePath, destPath)
                    End If
                Else
                    Dim filePath As String = g_strMountHiddenPath_tmp + "\BriveriaRdvd." + Format(g_iISOIndex - 1, "000")
                    Dim destPath As String = g_strISORootPath + "\BriveriaRdvd." + Format(g_iISOIndex - 1, "000")
                    Dim engineFilePath As String = g_strMountHiddenPath_tmp + "\CD1\BurnEngine.txt"
                    Dim engineDestPath As String = g_strISORootPath + "\BurnEngine.txt"
                    If IO.File.Exists(filePath) Then
                        If Not System.IO.Directory.Exists(g_strISORootPath) Then
                            My.Computer.FileSystem.CreateDirectory(g_strISORootPath)
                        End If
                        My.Computer.FileSystem.MoveFile(filePath, destPath)
                        My.Computer.FileSystem.CopyFile(engineFilePath, engineDestPath)
                    Else
                        Exit Do
                    End If
                End If
                If Oscd() <> True Then
                    bRet = False
                    Exit Do
                Else
                    g_iISOIndex = g_iISOIndex + 1
                    g_iISOFileCount = g_iISOFileCount + 1
                End If
                If g_bExitThreadFlag = True Then
                    bRet = False
                    Exit Do
                End If
            Catch ex As Exception
                bRet = False
                Exit Do
            End Try
        Loop

        ' g_iISOFileCount counts ISOs built without error. BURNISO uses it as the number of discs.
        g_OSCDTimer.Dispose()

        If bRet = True Then
            If g_iISOFileCount = 0 Then
                WriteMsg(CLanguage.GetString("ID_Burn_ProMsg9"))
                Me.Update()
                bRet = False
            Else
                Dim I As Integer = 1
                Dim SourceFilePath As String = ""
                While I <= g_iISOFileCount
                    SourceFilePath = g_strMountHiddenPath_tmp + "\CD" + I.ToString + ".iso"
                    If My.Computer.FileSystem.FileExists(SourceFilePath) = False Then
                        WriteMsg(CLanguage.GetString("ID_Burn_ProMsg9"))
                        Me.Update()
                        bRet = False
                        Exit While
                    End If
                    I = I + 1
                End While
            End If
            If bRet = True Then
                ProgressBar1.Value = 70
                WriteMsg(CLanguage.GetString("ID_Burn_ProMsg7"))
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Runs oscdimg from the registry InstallDir and waits for it. The volume label is AsRDVD_n,
    ''' and only disc 1 gets -b with the boot loader, which makes it bootable. Success means only
    ''' that the process started and exited; the exit code is not read, and CREATEISO checks that
    ''' the files exist instead.
    ''' </summary>
    Private Function Oscd()
        g_OSCDProcess = New System.Diagnostics.Process
        Dim strInstallDir As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\BRIVERIA\AI Recovery", "InstallDir", Nothing)
        Dim strOSCDExe As String = "oscdimg.exe"
        g_OSCDProcess.StartInfo.FileName = strInstallDir + strOSCDExe
        g_OSCDProcess.StartInfo.UseShellExecute = False
        g_OSCDProcess.StartInfo.CreateNoWindow = True
        g_OSCDProcess.EnableRaisingEvents = True
        Dim strArgument As String
        If g_iISOIndex = 1 Then
            strArgument = "-c -m -n -h -lAsRDVD_" + g_iISOIndex.ToString + " -b" + Chr(34) + g_strBootCDLoader + Chr(34) + " " _
                + Chr(34) + g_strISORootPath + Chr(34) + " " + Chr(34) + g_strISOPath + Chr(34)
        Else
            strArgument = "-c -m -n -h -lAsRDVD_" + g_iISOIndex.ToString + " " _
                + Chr(34) + g_strISORootPath + Chr(34) + " " + Chr(34) + g_strISOPath + Chr(34)
        End If
        g_OSCDProcess.StartInfo.Arguments = strArgument
        Try
            g_OSCDProcess.Start()
            g_OSCDProcess.WaitForExit()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Sub TimerProcOSCD(ByVal state As Object)
        g_OSCDTime = g_OSCDTime + 1
        Dim strHour As String, strMinute As String, strSecond As String
        strHour = Format(g_OSCDTime \ (60 * 60), "00")
        strMinute = Format(g_OSCDTime \ 60 Mod 60, "00")
        strSecond = Format(g_OSCDTime Mod 60, "00")
        WriteMsg(CLanguage.GetString("ID_Burn_ProMsg5") + "  " + strHour & ":" & strMinute & ":" & strSecond)
        ' One bar step every 30 seconds of ISO building, stopping below 70.
        If (g_OSCDTime Mod 30 = 0) And (ProgressBar1.Value < 70) Then
            ProgressBar1.Increment(1)
        End If
    End Sub

    ''' <summary>
    ''' Burns CD1 through CDcount in order onto the selected writer. The bar starts each disc at 70
    ''' + (30\count)*(n-1). A failed disc shows Err12_n or Err13_n and leaves g_iISOIndex unchanged,
    ''' so the same disc is tried again until it succeeds or the user cancels. The result is True
    ''' only when the index has passed the count.
    ''' </summary>
    Public Function BURNISO()
        Dim bRet As Boolean = False
        g_iISOIndex = 1
        Try
            If g_iISOFileCount = 0 Then
                WriteMsg(CLanguage.GetString("ID_Burn_ProMsg9"))
                Me.Update()
                GoTo Label_End
            End If
            Do While g_iISOIndex <= g_iISOFileCount
                If g_bExitThreadFlag = True Then
                    GoTo Label_Err
                End If
                Dim strDrvLetter As String = g_BurnHelp.GetDrvLetter(g_DVDMap(g_CurrentDVDWriterIndex))
                ' The drive letter without its colon is what the tray lock, unlock and eject calls
                ' take.
                g_DriveLetter = strDrvLetter.TrimEnd(":")
                g_strISOPath = g_strMountHiddenPath_tmp + "\CD" + g_iISOIndex.ToString + ".iso"
                If Not My.Computer.FileSystem.FileExists(g_strISOPath) Then
                    MessageBox.Show(g_WindowHandle, CLanguage.GetString("ID_Burn_ProMsg9"), "AI RECOVERY")
                    WriteMsg(CLanguage.GetString("ID_Burn_ProMsg9"))
                    Me.Update()
                    GoTo Label_Err
                Else
                    ProgressBar1.Value = 70 + (30 \ g_iISOFileCount) * (g_iISOIndex - 1)
                    Dim bRc As Boolean = CheckMediaAndBurn()
                    ' Whatever happened, the tray is ejected after each attempt so the disc can be
                    ' removed or swapped.
                    g_bBurnInProgress = False
                    Try
                        RDvdImage.OpenTrayFromLockState(g_DriveLetter)
                    Catch ex As Exception
                    End Try
                    If bRc Then
                        g_iISOIndex = g_iISOIndex + 1
                    Else
                        If Not g_bBurnSuccess Then
                            Dim msgID As String = "ID_Burn_Err12_" + g_iISOIndex.ToString
                            MessageBox.Show(g_WindowHandle, CLanguage.GetString(msgID), "AI RECOVERY")
                        ElseIf Not g_bCheckSuccess Then
                            Dim msgID As String = "ID_Burn_Err13_" + g_iISOIndex.ToString
                            MessageBox.Show(g_WindowHandle, CLanguage.GetString(msgID), "AI RECOVERY")
                        End If
                    End If
                End If
            Loop
Label_Err:
            If g_iISOIndex > g_iISOFileCount Then
                bRet = True
            End If
        Catch ex As Exception
            bRet = False
        End Try
Label_End:
        Return bRet
    End Function

    ''' <summary>
    ''' A result of 1 from IsMediaWritable burns at once. Any other result ejects the tray, shows
    ''' the insert message for disc n and polls MediaDetectingProc every 3 seconds until a disc is
    ''' accepted or the exit flag is raised.
    ''' </summary>
    Private Function CheckMediaAndBurn()
        Dim bRet As Boolean
        Select Case g_BurnHelp.IsMediaWritable(g_DVDMap(g_CurrentDVDWriterIndex))
            Case 1
                Return burn_iso()
            Case Else
                Dim strMsgText As String = "ID_Burn_ProMsg10_" + g_iISOIndex.ToString
                WriteMsg(CLanguage.GetString(strMsgText) + ".")
                Me.Update()
                Try
                    RDvdImage.OpenTrayFromLockState(g_DriveLetter)
                    While True
                        If g_bExitThreadFlag = True Then
                            GoTo Label_Err
                        End If
                        If MediaDetectingProc() = True Then
                            bRet = burn_iso()
                            Return bRet
                        End If
                        sleep(3000)
                    End While
                Catch ex As Exception
                End Try
        End Select
Label_Err:
        Return False
    End Function

    ''' <summary>
    ''' One probe under g_mtxMediaDetecting, skipped while a burn is in progress. Code 1 returns
    ''' True. Code 0 repeats ID_Burn_ProMsg11 every 20th probe, about one minute at the caller's
    ''' 3-second pace. Code -1 shows ProMsg12 and ejects the tray.
    ''' </summary>
    Private Function MediaDetectingProc()
        Dim bRet As Boolean = False
        g_mtxMediaDetecting.WaitOne()
        If g_bBurnInProgress = False Then
            Dim nRc As Integer = g_BurnHelp.IsMediaWritable(g_DVDMap(g_CurrentDVDWriterIndex))
            Select Case nRc
                Case 0
                    g_MediaDetectTimeout = g_MediaDetectTimeout + 1
                    If g_MediaDetectTimeout >= 20 Then
                        g_MediaDetectTimeout = 0
                        WriteMsg(CLanguage.GetString("ID_Burn_ProMsg11"))
                    End If
                Case 1
                    g_MediaDetectTimeout = 0
                    bRet = True
                Case -1
                    g_MediaDetectTimeout = 0
                    WriteMsg(CLanguage.GetString("ID_Burn_ProMsg12"))
                    Me.Update()
                    Try
                        RDvdImage.OpenTrayFromLockState(g_DriveLetter)
                    Catch ex As Exception
                    End Try

            End Select
        End If
        g_mtxMediaDetecting.ReleaseMutex()
        Return bRet
    End Function

    ''' <summary>
    ''' Locks the tray and resets both success flags, then burns with CPowerBurner or waits for
    ''' BurnHelper.exe. During the BurnHelper.exe wait, WndProc may clear g_bBurnSuccess through
    ''' message &amp;H402. Verification runs only after a successful burn.
    ''' </summary>
    Private Function burn_iso()
        If g_bExitThreadFlag = True Then
            Return False
        End If
        RDvdImage.LockUnlockTray(g_DriveLetter, True)
        g_bCheckSuccess = True
        g_bBurnSuccess = True
        Dim strMsgText As String = "ID_Burn_ProMsg13_" + g_iISOIndex.ToString
        WriteMsg(CLanguage.GetString(strMsgText) + ".")
        Me.Update()
        If g_fPowerInstall Then
            Try
                g_bBurnSuccess = CPowerBurner.BurnbyPower2Go(g_strISOPath, g_DVDMap(g_CurrentDVDWriterIndex), g_strWndClassName)
            Catch ex As Exception
                g_bBurnSuccess = False
                Return False
            End Try
        Else
            g_BurnProcess = New System.Diagnostics.Process
            g_BurnProcess.StartInfo.FileName = "BurnHelper.exe"
            g_BurnProcess.StartInfo.UseShellExecute = False
            g_BurnProcess.StartInfo.CreateNoWindow = True
            g_BurnProcess.EnableRaisingEvents = True

            g_BurnProcess.StartInfo.Arguments = g_DVDMap(g_CurrentDVDWriterIndex).ToString + " " + Chr(34) + g_strISOPath + Chr(34) + " " + g_strWndClassName

            Try
                ' g_bBurnInProgress is set before the process starts, so a concurrent media probe
                ' is skipped for the whole burn.
                g_bBurnInProgress = True
                g_BurnProcess.Start()
                g_BurnProcess.WaitForExit()
            Catch ex As Exception
                g_bBurnSuccess = False
                Return False
            End Try
        End If

        g_bBurnInProgress = False
        If g_bBurnSuccess = False Or g_bExitThreadFlag = True Then
            Return False
        End If
        ' The last disc sets the bar to 100 before its verification starts.
        If g_iISOIndex = g_iISOFileCount Then
            ProgressBar1.Value = 100
        End If
        Try
            Dim strPercent As String = CLanguage.GetString("ID_Burn_ProMsg18")
            strPercent = strPercent + "0%"
            WriteMsg(strPercent)
            Me.Update()
            If CheckBurnResult() = False Then
                g_bCheckSuccess = False
                WriteMsg(CLanguage.GetString("ID_Burn_Err10"))
                Me.Update()
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Shows verification progress every 500 ms using the same p+1 display as the backup timer,
    ''' with no change to the bar.
    ''' </summary>
    Private Sub TimerProcCheck(ByVal state As Object)
        Dim strMsgText As String = CLanguage.GetString("ID_Burn_ProMsg18")
        If g_pCheckPercent.ToInt32 < 99 Then
            Dim strPercent As String = (g_pCheckPercent.ToInt32 + 1).ToString
            WriteMsg(strMsgText + "  " + strPercent + "%")
        ElseIf g_pCheckPercent.ToInt32 = 99 Then
            Dim strPercent As String = (g_pCheckPercent.ToInt32 + 1).ToString
            WriteMsg(strMsgText + "  " + strPercent + "%")
        End If
    End Sub

    ''' <summary>
    ''' Verifies the disc by passing the ISO path and the raw device path \\.\X: to
    ''' CDiscvrfy.CheckBurnResult. TimerProcCheck reports g_pCheckPercent while the check runs.
    ''' </summary>
    Private Function CheckBurnResult()
        Dim bRet As Boolean = False
        If g_bExitThreadFlag = True Then
            GoTo Label_Err
        End If
        Try
            Dim strDrvLetter As String
            Dim strFilePath As String = "\\.\"
            strDrvLetter = g_BurnHelp.GetDrvLetter(g_DVDMap(g_CurrentDVDWriterIndex))
            strFilePath = strFilePath + strDrvLetter
            g_CheckTimer = New Threading.Timer(AddressOf TimerProcCheck)
            g_CheckTimer.Change(0, 500)
            bRet = CDiscvrfy.CheckBurnResult(g_pCheckPercent, g_strISOPath, strFilePath)
            g_CheckTimer.Dispose()
        Catch ex As Exception
            bRet = False
        End Try
Label_Err:
        Return bRet
    End Function

    ''' <summary>
    ''' Unmounts boot.wim and the hidden partition, then removes the mount folder and the temp tree.
    ''' After a user cancel, the delete is retried on a 500 ms timer, and this method blocks until
    ''' DelTmpDirProc succeeds and clears the timer field.
    ''' </summary>
    Private Sub restore_recovery()
        mount_boot(False)
        If System.IO.Directory.Exists(g_strMountHiddenPath) Then
            'unmount
            HidMnt.HiddenUnMount(g_strMountHiddenPath)
            Directory.Delete(g_strMountHiddenPath)
        End If
        If g_bExitThreadFlag Then
            g_DelTmpDirTimer = New Threading.Timer(AddressOf DelTmpDirProc)
            g_DelTmpDirTimer.Change(0, 500)
            While Not IsNothing(g_DelTmpDirTimer)
                sleep(500)
            End While
        Else
            Try
                If Directory.Exists(g_strMountHiddenPath_tmp) Then
                    Directory.Delete(g_strMountHiddenPath_tmp, True)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The timer is disposed and cleared only after a delete that does not throw. That cleared
    ''' field is what ends the wait loop in restore_recovery.
    ''' </summary>
    Private Sub DelTmpDirProc(ByVal state As Object)
        Try
            If Directory.Exists(g_strMountHiddenPath_tmp) Then
                Directory.Delete(g_strMountHiddenPath_tmp, True)
            End If
            g_DelTmpDirTimer.Dispose()
            g_DelTmpDirTimer = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Sub sleep(ByVal millisecond As Integer)
        System.Threading.Thread.Sleep(millisecond)
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        ' Every writer lookup reads this index into g_DVDMap, so a new selection takes effect on
        ' the next helper call.
        g_CurrentDVDWriterIndex = ComboBox1.SelectedIndex
    End Sub

    Public Sub WriteMsg(ByVal msg As String)
        ' Update forces a repaint at once, since callers often run on the worker thread or on
        ' timer threads.
        Label8.Text = msg
        Label8.Update()
    End Sub

    ''' <summary>
    ''' Receives progress and failure messages during a burn. &amp;H402 marks the burn as failed.
    ''' &amp;H401 carries the percent in LParam and drives the label and the progress bar, and it is
    ''' ignored after a cancel.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Select Case m.Msg

            Case &H402   'WM_USER + 2

                g_bBurnSuccess = False

            Case &H401   'WM_USER + 1

                If Not g_bExitThreadFlag Then
                    Dim iPct As Integer = m.LParam
                    Dim iRealPct As Integer
                    Dim strMsgText As String
                    If iPct <> g_iOldPct Then
                        If iPct < 100 Then
                            iRealPct = iPct + 1
                        Else
                            iRealPct = 100
                        End If
                        strMsgText = "ID_Burn_ProMsg16_" + g_iISOIndex.ToString
                        WriteMsg(CLanguage.GetString(strMsgText) + "  " + iRealPct.ToString + "%")
                        g_iOldPct = iPct
                    End If

                    If g_iISOFileCount = 1 Then
                        ' With one disc the bar is 70 + pct\3, and values over 100 are skipped.
                        ' Example: pct = 60 gives 90.
                        If (70 + iPct \ 3) <= 100 Then
                            ProgressBar1.Value = 70 + iPct \ 3
                        End If
                    ElseIf g_iISOFileCount = 0 Then
                        'do nothing
                    Else
                        Dim avg As Integer = 30 \ g_iISOFileCount
                        ' For several discs, each disc's share starts at 70 + (30\count)*(n-1),
                        ' and pct is scaled by CLng(100*count/30). Example: 2 discs, disc 2, pct =
                        ' 50 gives 70 + 15 + 50\7 = 92.
                        Dim value As Integer = 70 + (avg * (g_iISOIndex - 1)) + iPct \ CLng(100 * g_iISOFileCount / 30)
                        If value > 100 Then
                            ProgressBar1.Value = 100
                        Else
                            ProgressBar1.Value = value
                        End If
                    End If

                End If

        End Select

        ' Every message, including the two handled here, is still passed to the base window
        ' procedure.
        MyBase.WndProc(m)

    End Sub

End Class
