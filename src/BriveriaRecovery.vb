''' <summary>
''' Declares entry points in native DLLs so managed code can call them as shared methods, grouped by
''' class: hidden partition mounting, disk image backup with tray control, localized strings, burn
''' verification, Power2Go burning and model and board name lookup. No state is kept here, and each
''' DLL loads on the first call into it, so a missing DLL or entry point shows up only then as an
''' exception.
''' </summary>
Public Class HidMnt

    Public Declare Auto Function HiddenMount Lib "HiddenMount.dll" (ByVal dwDiskIdx As Integer, ByVal dwPttnIdx As Integer, ByVal szPath As String) As Boolean



    Public Declare Auto Function HiddenUnMount Lib "HiddenMount.dll" (ByVal szPath As String) As Boolean

    Public Declare Auto Function DelRepasePoint Lib "HiddenMount.dll" (ByVal szPath As String) As Boolean


End Class

Public Class RDvdImage

    ''' <summary>
    ''' The library path is rooted without a drive letter, so it resolves against the root of the
    ''' current drive, not the application folder.
    ''' </summary>
    Public Declare Auto Function GetTotalSectors Lib "\RecoverDVD\abrtexpt.dll" (ByVal uDiskIdx As Integer) As Integer

    Public Declare Auto Function GetDiskCount Lib "\RecoverDVD\abrtexpt.dll" () As Integer

    ''' <summary>
    ''' progress is passed by reference, so the native code gets the address of the caller's IntPtr
    ''' and can write to it.
    ''' </summary>
    Public Declare Auto Function FullBackup Lib "\RecoverDVD\abrtexpt.dll" (ByVal uDiskIdx As Integer, ByVal pszImgPath As String, ByRef progress As IntPtr, ByVal uSplitSize As Integer, ByVal uCompress As Integer) As Integer

    Public Declare Auto Sub Terminate Lib "\RecoverDVD\abrtexpt.dll" ()


    Public Declare Auto Sub LockUnlockTray Lib "\RecoverDVD\abrtexpt.dll" (ByVal drvLetter As String, ByVal fLock As Boolean)

    Public Declare Auto Sub OpenTrayFromLockState Lib "\RecoverDVD\abrtexpt.dll" (ByVal drvLetter As String)
End Class

Public Class CLanguage
    Public Declare Auto Function Init Lib "RecoveryDVDLang.dll" (ByVal langId As Integer) As Integer
    Public Declare Auto Function GetString Lib "RecoveryDVDLang.dll" (ByVal strKeyName As String) As String
End Class

Public Class CDiscvrfy
    Public Declare Auto Function CheckBurnResult Lib "discvrfy.dll" (ByRef progress As IntPtr, ByVal isofile As String, ByVal drvPath As String) As Boolean
    Public Declare Auto Sub Uninit Lib "discvrfy.dll" ()
End Class

Public Class CPowerBurner
    Public Declare Auto Function BurnbyPower2Go Lib "PowerBurner.dll" (ByVal isofile As String, ByVal dwDrvIndex As Integer, ByVal strClassName As String) As Boolean
    Public Declare Auto Function IsPower2GoInstalled Lib "PowerBurner.dll" () As Boolean
    Public Declare Auto Sub AbortBurning Lib "PowerBurner.dll" ()
End Class

Public Class CModuleName
    ''' <summary>
    ''' The caller allocates both Char arrays and passes their lengths, and Unicode marshaling
    ''' matches the W-suffixed entry point.
    ''' </summary>
    Public Declare Unicode Function GetModelNameW Lib "rcdio.dll" (ByVal szModel As Char(), ByVal modelLen As Integer, ByVal szBoard As Char(), ByVal boardLen As Integer) As Boolean
End Class
